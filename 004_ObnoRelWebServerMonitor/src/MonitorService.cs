/*
 * Runs one AppPoolControllerClient per host pool and applies console commands to them. Main calls
 * OnStart, reads commands until quit or end of input, and then calls OnStop. OnStart registers the
 * static channel to the low-privilege service before creating the clients. All clients share one
 * stop event, and recycle replaces a client in the list.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.ServiceProcess;
using System.Threading;
using UWS.Configuration;
using UWS.LowPrivilegeUtilities;

namespace ObnoRel.WebServer.Monitor
{
    /// <summary>
    /// The monitoring service: one AppPoolControllerClient per host pool of the metabase. Run from a console, it reads one
    /// command a line: status, recycle, kill, reload, suspend &lt;application guid&gt;, quit (or end of input).
    /// </summary>
    internal class MonitorService : ServiceBase
    {
        /// <summary>
        /// The client channel to the low-privilege service, which starts the host processes of Network Service pools.
        /// </summary>
        internal static IChannel lowPrivServiceIpcClientChannel;

        private readonly ManualResetEvent stopSignal = new ManualResetEvent(false);
        private readonly List<AppPoolControllerClient> clients = new List<AppPoolControllerClient>();

        protected override void OnStart(string[] args)
        {
            // The channel is named after the service's port, because
            // ProcessHelper.CreateHostedInstance builds the object URI from ChannelName.
            lowPrivServiceIpcClientChannel = new IpcClientChannel(ProcessHelper.ServicePortName, new BinaryClientFormatterSinkProvider());
            ChannelServices.RegisterChannel(lowPrivServiceIpcClientChannel, false);
            foreach (HostProcessConfigEntry pool in Metabase.GetHostPools())
            {
                AppPoolControllerClient client = new AppPoolControllerClient(pool, stopSignal);
                clients.Add(client);
                client.StartMonitoring();
            }
        }

        protected override void OnStop()
        {
            // The shared event is set once for all clients before each client is finished in turn.
            stopSignal.Set();
            foreach (AppPoolControllerClient client in clients)
                client.FinishMonitoring(true);
        }

        private void Execute(string[] command)
        {
            // Only reload reads the metabase, once for all clients.
            List<HostProcessConfigEntry> pools = command[0] == "reload" ? Metabase.GetHostPools() : null;
            // An index loop, because recycle assigns into the list, which would break a foreach
            // enumerator.
            for (int i = 0; i < clients.Count; i++)
            {
                AppPoolControllerClient client = clients[i];
                switch (command[0])
                {
                    case "status":
                        Console.WriteLine("{0}: {1}", client.appPoolConfigData, client.GetHostProcessStatusUIText());
                        break;
                    case "recycle":
                        clients[i] = client.Recycle();
                        break;
                    case "kill":
                        client.KillHost();
                        break;
                    case "reload":
                        // Pools are matched by HostID, so a pool added to the metabase after start
                        // gets no client, and a removed one keeps its old configuration.
                        HostProcessConfigEntry pool = pools.Find(p => p.HostID == client.appPoolConfigData.HostID);
                        if (pool != null)
                        {
                            client.appPoolConfigData = pool;
                            client.TryToReloadApplicationsFromOutsideOfMonitoringLoop();
                        }
                        break;
                    // Any other argument count falls to default. A malformed GUID throws
                    // FormatException, which Main reports.
                    case "suspend" when command.Length == 2:
                        Guid appID = new Guid(command[1]);
                        if (client.appPoolConfigData.Applications.ContainsKey(appID))
                            client.SuspendApp(appID);
                        break;
                    // Returns after one message without touching the other clients; with no
                    // clients, nothing is printed.
                    default:
                        Console.WriteLine("Commands: status, recycle, kill, reload, suspend <application guid>, quit");
                        return;
                }
            }
        }

        private static void Main(string[] args)
        {
            MonitorService service = new MonitorService();
            service.OnStart(args);
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
            {
                // Blank lines split into nothing and are skipped.
                string[] command = line.Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (command.Length == 0)
                    continue;
                try
                {
                    service.Execute(command);
                }
                catch (Exception ex)
                {
                    // An exception stops the command at that client, so later clients are left
                    // unchanged, but the loop continues with the next line.
                    Console.WriteLine(ex.GetBaseException().Message);
                }
            }
            service.OnStop();
        }
    }
}
