// Stand-in for the low-privilege service (UWS.LowPrivilegeUtilities), which on Windows runs under the Network Service
// account and starts the host processes of the monitor's Network Service pools, so that they run under that account.
// This one serves the project's own ProcessHelper on the IPC port ProcessHelper.ServicePortName at
// ProcessHelper.ObjectUri until it is stopped; the processes it starts run under the account that started it.
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;

namespace UWS.LowPrivilegeUtilities
{
    internal static class Program
    {
        private static void Main()
        {
            ChannelServices.RegisterChannel(new IpcServerChannel(ProcessHelper.ServicePortName, ProcessHelper.ServicePortName), false);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(ProcessHelper), ProcessHelper.ObjectUri, WellKnownObjectMode.Singleton);
            Console.WriteLine("lowpriv: serving {0} on IPC port {1}", ProcessHelper.ObjectUri, ProcessHelper.ServicePortName);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
