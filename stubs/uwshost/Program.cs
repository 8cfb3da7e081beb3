// Stand-in for the web server's host process: the executable the monitor starts for a host pool, with the pool's
// host ID as its argument, which on Windows hosts the pool's ASP.NET applications. This one serves the monitor's
// IAppPoolController over the IPC ports MonitoringRemote names, keeps the applications it is given, and while its
// listeners are started answers every HTTP request on an application's endpoints with the application's name.
using System;
using System.Diagnostics;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;
using ObnoRel.WebServer.Core;
using UWS.MonitoringCommons;

namespace UWS.Host
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            Guid hostID = new Guid(args[0]);
            int processID = Process.GetCurrentProcess().Id;
            AppPoolController controller = new AppPoolController(hostID, processID);
            RemotingServices.Marshal(controller, MonitoringRemote.AppPoolControllerUri, typeof(IAppPoolController));
            string mainPort = MonitoringRemote.GetMainChannelName(hostID, processID);
            ChannelServices.RegisterChannel(new IpcServerChannel(mainPort, mainPort), false);
            Console.WriteLine("uwshost {0:B}: process {1} serving on IPC port {2}", hostID, processID, mainPort);
            controller.RegisterEmergencyChannel();
            controller.Unloaded.WaitOne();
            // Let the PrepareForUnload call return to the monitor before the process ends.
            Thread.Sleep(500);
            Console.WriteLine("uwshost {0:B}: process {1} unloaded", hostID, processID);
            return 0;
        }
    }
}
