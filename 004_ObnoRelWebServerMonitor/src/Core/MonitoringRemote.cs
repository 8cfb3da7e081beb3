using System;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using ObnoRel.WebServer.Core;

namespace UWS.MonitoringCommons
{
    /// <summary>
    /// The IPC channels between the monitor and a host process. A host serves its controller on two IPC ports:
    /// the main one, named from the host ID and its process ID, and the emergency one, named from the host ID alone,
    /// through which a restarted monitor finds a host left running. A client channel bears the name of the port it talks to.
    /// </summary>
    public static class MonitoringRemote
    {
        /// <summary>
        /// The object URI of the host's IAppPoolController.
        /// </summary>
        public const string AppPoolControllerUri = "AppPoolController.rem";

        public static string GetMainChannelName(Guid hostID, int processID)
        {
            return string.Format("UWSHost_{0:N}_{1}", hostID, processID);
        }

        public static string GetEmergencyChannelName(Guid hostID)
        {
            return string.Format("UWSHost_{0:N}", hostID);
        }

        public static IChannel RegisterMainHostClientChannel(Guid hostID, int processID)
        {
            return RegisterClientChannel(GetMainChannelName(hostID, processID));
        }

        public static IChannel RegisterHostEmergencyClientChannel(Guid hostID)
        {
            return RegisterClientChannel(GetEmergencyChannelName(hostID));
        }

        /// <summary>
        /// Returns the proxy of the IAppPoolController served on the port the channel is named after.
        /// </summary>
        public static IAppPoolController GetRemoteAppPoolInstance(IChannel channel)
        {
            return (IAppPoolController)Activator.GetObject(typeof(IAppPoolController),
                string.Format("ipc://{0}/{1}", channel.ChannelName, AppPoolControllerUri));
        }

        private static IChannel RegisterClientChannel(string name)
        {
            // Mono's IPC client channel needs a sink provider (null throws).
            IpcClientChannel channel = new IpcClientChannel(name, new BinaryClientFormatterSinkProvider());
            ChannelServices.RegisterChannel(channel, false);
            return channel;
        }
    }
}
