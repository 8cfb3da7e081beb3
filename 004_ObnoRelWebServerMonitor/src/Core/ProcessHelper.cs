using System;
using System.Diagnostics;
using System.Runtime.Remoting.Channels;

namespace UWS.LowPrivilegeUtilities
{
    /// <summary>
    /// The remote object of the low-privilege service, which runs under the Network Service account:
    /// processes it starts run under that account too.
    /// </summary>
    public class ProcessHelper : MarshalByRefObject
    {
        /// <summary>
        /// The IPC port the low-privilege service serves on; the monitor's client channel bears this name.
        /// </summary>
        public const string ServicePortName = "UWS.LowPrivilegeUtilities";

        public const string ObjectUri = "ProcessHelper.rem";

        /// <summary>
        /// Returns the proxy of the instance the low-privilege service hosts on the port the channel is named after.
        /// </summary>
        public static ProcessHelper CreateHostedInstance(IChannel channel)
        {
            return (ProcessHelper)Activator.GetObject(typeof(ProcessHelper),
                string.Format("ipc://{0}/{1}", channel.ChannelName, ObjectUri));
        }

        /// <summary>
        /// Starts a process without a window and returns its ID.
        /// </summary>
        public int StartProcess(string path, string arguments)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo(path, arguments);
            startInfo.UseShellExecute = false;
            startInfo.CreateNoWindow = true;
            using (Process process = Process.Start(startInfo))
            {
                return process.Id;
            }
        }
    }
}
