// Stand-in for the web server's host process (see Program.cs): the IAppPoolController it serves.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;
using ObnoRel.WebServer.Core;
using UWS.Configuration;
using UWS.MonitoringCommons;

namespace UWS.Host
{
    /// <summary>
    /// Keeps the host's applications by ID and answers the monitor's calls, each under a lock on
    /// the controller, which the emergency-port thread also takes while it retries every 500 ms.
    /// The listening flag lets applications loaded later start at once. An application is replaced,
    /// unsuspended, only when its name or address list differs, and StartHttpListeners skips
    /// suspended ones. Retiring sets HostProcessRetired, which ends the retry loop, then drops
    /// every application and the emergency port and sets Unloaded. A null lifetime lease keeps the
    /// marshalled controller alive.
    /// </summary>
    internal class AppPoolController : MarshalByRefObject, IAppPoolController
    {
        private readonly Dictionary<Guid, HostedApplication> applications = new Dictionary<Guid, HostedApplication>();
        private readonly ProcessEnvironment environment = new ProcessEnvironment();
        private IChannel emergencyChannel;
        private bool listening;

        /// <summary>
        /// Set once the host has unloaded and may end.
        /// </summary>
        public readonly ManualResetEvent Unloaded = new ManualResetEvent(false);

        public AppPoolController(Guid hostID, int processID)
        {
            environment.HostID = hostID;
            environment.ProcessID = processID;
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }

        /// <summary>
        /// Serves on the emergency port too, as soon as no other host of the pool holds it
        /// (while recycling, the retiring host still does).
        /// </summary>
        public void RegisterEmergencyChannel()
        {
            string port = MonitoringRemote.GetEmergencyChannelName(environment.HostID);
            new Thread(() =>
            {
                while (true)
                {
                    lock (this)
                    {
                        if (environment.HostProcessRetired)
                            return;
                        try
                        {
                            emergencyChannel = new IpcServerChannel(port, port);
                            ChannelServices.RegisterChannel(emergencyChannel, false);
                            Console.WriteLine("uwshost {0:B}: process {1} serving on IPC port {2}", environment.HostID, environment.ProcessID, port);
                            return;
                        }
                        catch
                        {
                            emergencyChannel = null;
                        }
                    }
                    Thread.Sleep(500);
                }
            }) { IsBackground = true }.Start();
        }

        public ProcessEnvironment GetEnvironmentInfo()
        {
            lock (this)
                return environment;
        }

        public void StartNewAppsAndRestartChanged(ListenEndpoint[] endpoints, bool startHttpListener)
        {
            lock (this)
            {
                foreach (ListenEndpoint endpoint in endpoints)
                {
                    HostedApplication app;
                    if (applications.TryGetValue(endpoint.ApplicationID, out app))
                    {
                        if (app.Endpoint.ApplicationName == endpoint.ApplicationName && app.Endpoint.Addresses.SequenceEqual(endpoint.Addresses))
                            continue;
                        app.Stop();
                    }
                    app = new HostedApplication(endpoint);
                    applications[endpoint.ApplicationID] = app;
                    Console.WriteLine("uwshost {0:B}: loaded {1}", environment.HostID, endpoint);
                    if (listening)
                        app.Start();
                }
                if (startHttpListener)
                    StartHttpListeners();
            }
        }

        public void UnloadRemovedApps(ListenEndpoint[] endpoints)
        {
            lock (this)
            {
                foreach (Guid id in applications.Keys.ToArray())
                {
                    if (endpoints.Any(e => e.ApplicationID == id))
                        continue;
                    applications[id].Stop();
                    applications.Remove(id);
                    Console.WriteLine("uwshost {0:B}: unloaded {1:B}", environment.HostID, id);
                }
            }
        }

        public void StartHttpListeners()
        {
            lock (this)
            {
                listening = true;
                foreach (HostedApplication app in applications.Values)
                    if (!app.Suspended)
                        app.Start();
            }
        }

        public void StopHttpListerners()
        {
            lock (this)
            {
                listening = false;
                foreach (HostedApplication app in applications.Values)
                    app.Stop();
            }
        }

        public void PrepareForUnload()
        {
            lock (this)
            {
                environment.HostProcessRetired = true;
                StopHttpListerners();
                applications.Clear();
                if (emergencyChannel != null)
                    ChannelServices.UnregisterChannel(emergencyChannel);
                emergencyChannel = null;
                Unloaded.Set();
            }
        }

        public void SuspendApplication(Guid appOrRedirID)
        {
            lock (this)
            {
                HostedApplication app;
                if (!applications.TryGetValue(appOrRedirID, out app))
                    throw new ArgumentException(string.Format("No application {0:B} in this host.", appOrRedirID));
                app.Suspended = true;
                app.Stop();
                Console.WriteLine("uwshost {0:B}: suspended {1}", environment.HostID, app.Endpoint);
            }
        }
    }
}
