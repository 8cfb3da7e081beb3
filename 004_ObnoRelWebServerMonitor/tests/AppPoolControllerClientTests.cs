/*
 * Runs AppPoolControllerClient against real host processes on a Linux system. Each test builds a
 * client for a pool from the copied metabase and starts monitoring. It then checks, by HTTP
 * requests to localhost ports, that the host's applications answer, come back, move, reload or
 * stop. Monitor records each client and host it sees so that Dispose can finish them before
 * deleting the metabase copy. The constructor makes that copy before any test reads the metabase.
 * Several tests read /proc or send signals with kill, so they depend on Linux.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;
using System.Xml.Linq;
using ObnoRel.WebServer.Monitor;
using UWS.Configuration;
using UWS.LowPrivilegeUtilities;
using Xunit;

namespace ObnoRel.WebServer.Monitor.Tests
{
    /// <summary>
    /// Monitors the sample pool with two applications (One on 8091 and 8092, Two on 8091) from a copy of the sample
    /// metabase, through host processes of the uwshost stand-in, and ends every monitor and host it started.
    /// </summary>
    public class AppPoolControllerClientTests : IDisposable
    {
        /// <summary>
        /// PoolID must equal the HostID of a pool in the sample metabase, since Pool() finds the
        /// pool by it. The leftover-host test passes it to the host and expects it in the IPC port
        /// name. AppTwoID is the application that SuspendApp stops.
        /// </summary>
        private static readonly Guid PoolID = new Guid("9b0e4c2a-6d1f-4e8b-a3c5-7f2d1e0b9a64");
        private static readonly Guid AppTwoID = new Guid("c84d1a6f-2e3b-4f70-9a15-d6b8e2c7f041");
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so every test starts with its
        /// own stop event and empty lists. Each client of a test gets the same event, and only the
        /// recycle test sets it.
        /// </summary>
        private readonly ManualResetEvent globalStop = new ManualResetEvent(false);
        private readonly List<AppPoolControllerClient> clients = new List<AppPoolControllerClient>();
        private readonly List<Process> hosts = new List<Process>();

        public AppPoolControllerClientTests()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test's base directory to the first folder that holds the sample
            // metabase. TrimEnd('/') makes GetDirectoryName drop the last folder rather than only
            // the trailing slash. If no ancestor holds the file, the walk reaches the root and
            // ends in an exception.
            while (!File.Exists(Path.Combine(dir, "002_UWSAppLocator/metabase.xml")))
                dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            // Overwriting replaces a copy left by an earlier run, and the reload test edits only
            // this copy.
            File.Copy(Path.Combine(dir, "002_UWSAppLocator/metabase.xml"), Metabase.MetabasePath, true);
        }

        public void Dispose()
        {
            // Monitoring is finished first, because a host unloads and exits by itself after
            // FinishMonitoring(true). The loop below then gives each host up to 5 s and kills only
            // those still running. Hosts that have already exited pass at once.
            foreach (AppPoolControllerClient client in clients)
                client.FinishMonitoring(true);
            foreach (Process host in hosts)
                if (!host.WaitForExit(5000))
                    host.Kill();
            File.Delete(Metabase.MetabasePath);
        }

        private static HostProcessConfigEntry Pool()
        {
            // Find gives null when no pool has PoolID.
            return Metabase.GetHostPools().Find(p => p.HostID == PoolID);
        }

        private AppPoolControllerClient Monitor(AppPoolControllerClient client)
        {
            clients.Add(client);
            // The client has a hostProcess only once it has seen the pool alive and holds a
            // controller. GetProcessById returns a separate Process object that Dispose can wait
            // on; it throws if that process has already ended.
            WaitFor(() => client.WasEverAlive && client.GetControllerQuick() != null);
            hosts.Add(Process.GetProcessById(client.hostProcess.Id));
            return client;
        }

        private AppPoolControllerClient StartMonitor()
        {
            AppPoolControllerClient client = new AppPoolControllerClient(Pool(), globalStop);
            client.StartMonitoring();
            return Monitor(client);
        }

        private static void WaitFor(Func<bool> condition)
        {
            // Polls every 100 ms and fails the test with "timed out" after 20 s. An exception
            // thrown by the condition ends the test at once.
            Stopwatch watch = Stopwatch.StartNew();
            while (!condition())
            {
                Assert.True(watch.Elapsed.TotalSeconds < 20, "timed out");
                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// The body of the answer, or null when nothing answers with success.
        /// </summary>
        private static string Get(int port, string path)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(string.Format("http://localhost:{0}{1}", port, path));
            // A fresh connection is made for each request, and proxy settings are ignored. This
            // keeps a request from reusing a connection to a host that was killed and from leaving
            // localhost.
            request.KeepAlive = false;
            request.Proxy = null;
            request.Timeout = 5000;
            try
            {
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                    return reader.ReadToEnd();
            }
            catch (WebException)
            {
                // GetResponse also throws WebException for error statuses such as 404 or 500, and
                // when no connection is possible. So null covers both "nothing listens" and "no
                // success".
                return null;
            }
        }

        private static void AssertAppsAnswer()
        {
            // These are the sample metabase's addresses: App One on two ports with different
            // paths, and App Two on 8091.
            Assert.Equal("Monitored App One", Get(8091, "/one/"));
            Assert.Equal("Monitored App One", Get(8092, "/one/page.aspx"));
            Assert.Equal("Monitored App Two", Get(8091, "/two/"));
        }

        [Fact]
        public void StartsHostLoadsApplicationsAndKeepsTheHeartbeat()
        {
            AppPoolControllerClient client = StartMonitor();
            AssertAppsAnswer();
            // The heartbeat counts as kept only if LastTimePoolWasAlive moves past the value read
            // just after startup.
            DateTime alive = client.LastTimePoolWasAlive;
            WaitFor(() => client.LastTimePoolWasAlive > alive);
        }

        [Fact]
        public void StartsANetworkServicePoolsHostThroughTheLowPrivilegeService()
        {
            ProcessStartInfo start = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lowpriv.exe"));
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            using (Process service = Process.Start(start))
            {
                try
                {
                    // Reading the first line waits until the service has registered its IPC
                    // server, before the client calls it.
                    Assert.StartsWith("lowpriv: serving", service.StandardOutput.ReadLine());
                    // The client channel MonitorService registers at its start.
                    MonitorService.lowPrivServiceIpcClientChannel = new IpcClientChannel(ProcessHelper.ServicePortName, new BinaryClientFormatterSinkProvider());
                    ChannelServices.RegisterChannel(MonitorService.lowPrivServiceIpcClientChannel, false);
                    // This is the pool whose Identity is NetworkService; its application answers
                    // on 8093.
                    HostProcessConfigEntry pool = Metabase.GetHostPools().Find(p => p.Identity == ProcessIdentity.NetworkService);
                    AppPoolControllerClient client = new AppPoolControllerClient(pool, globalStop);
                    client.StartMonitoring();
                    Monitor(client);
                    // The host is the service's child.
                    Assert.Equal(service.Id.ToString(), File.ReadAllText("/proc/" + client.hostProcess.Id + "/stat").Split(' ')[3]);
                    Assert.Equal("Monitored App Three", Get(8093, "/three/"));
                }
                finally
                {
                    // The kill sits in finally, so the service ends even when an assertion fails.
                    service.Kill();
                }
            }
        }

        [Fact]
        public void RestartsHostKilledFromOutside()
        {
            AppPoolControllerClient client = StartMonitor();
            int killed = client.hostProcess.Id;
            Process.GetProcessById(killed).Kill();
            // The wait lasts until the client holds a host with a different ID and App One answers
            // again. The new host joins the hosts list so that Dispose ends it.
            WaitFor(() => client.hostProcess != null && client.hostProcess.Id != killed && Get(8091, "/one/") != null);
            hosts.Add(Process.GetProcessById(client.hostProcess.Id));
            AssertAppsAnswer();

            // Stopped, the host keeps a round's heartbeat waiting; killed then, it fails that heartbeat.
            killed = client.hostProcess.Id;
            // kill runs as its own process and is waited for, so the host is stopped before the
            // sleep starts. The 1000 ms sleep equals the default HostProcessCheckDelayMillisec.
            Process.Start("kill", "-STOP " + killed).WaitForExit();
            Thread.Sleep(1000);
            Process.GetProcessById(killed).Kill();
            WaitFor(() => client.hostProcess != null && client.hostProcess.Id != killed && Get(8091, "/one/") != null);
            hosts.Add(Process.GetProcessById(client.hostProcess.Id));
            AssertAppsAnswer();
        }

        [Fact]
        public void AdoptsHostLeftRunningByAnEarlierMonitor()
        {
            // The host an earlier monitor started, serving on its emergency port.
            ProcessStartInfo start = new ProcessStartInfo(AppPoolRegistrationHelper.GetDefaultRegistrarPathSafely("uwshost"), PoolID.ToString());
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            Process leftover = Process.Start(start);
            hosts.Add(leftover);
            ManualResetEvent ready = new ManualResetEvent(false);
            leftover.OutputDataReceived += (sender, e) =>
            {
                // The handler fires only because output is redirected and BeginOutputReadLine is
                // called. PoolID formatted with "N" is 32 hex digits without hyphens.
                if (e.Data != null && e.Data.EndsWith(string.Format("serving on IPC port UWSHost_{0:N}", PoolID)))
                    ready.Set();
            };
            leftover.BeginOutputReadLine();
            Assert.True(ready.WaitOne(20000));

            AppPoolControllerClient client = StartMonitor();
            // The same process ID shows that the client took over the running host instead of
            // starting another.
            Assert.Equal(leftover.Id, client.hostProcess.Id);
            AssertAppsAnswer();
        }

        [Fact]
        public void RecycleMovesApplicationsToANewHost()
        {
            AppPoolControllerClient old = StartMonitor();
            Process oldHost = Process.GetProcessById(old.hostProcess.Id);
            // Recycle returns a new client, which Monitor registers and waits for. The old host
            // must exit within 5 s, and the old client then shows the same text as one that never
            // started.
            AppPoolControllerClient recycled = Monitor(old.Recycle());
            Assert.NotEqual(oldHost.Id, recycled.hostProcess.Id);
            Assert.True(oldHost.WaitForExit(5000));
            Assert.Equal("[Process never seen running]", old.GetHostProcessStatusUIText());
            AssertAppsAnswer();
        }

        [Fact]
        public void RecycleEndedByTheServiceStopFailsWithItsReason()
        {
            AppPoolControllerClient client = StartMonitor();
            globalStop.Set(); // The service stops before the new host answers.
            // Record.Exception captures the exception, so the orphan host below is killed before
            // any assertion can end the test.
            Exception error = Record.Exception(() => client.Recycle());
            // The new host, which no monitor watches.
            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                int pid;
                // /proc/<pid>/cmdline separates arguments with NUL, so this matches the host
                // program followed by PoolID as its first argument. Hosts already in the list are
                // skipped, and Dispose ends those.
                if (int.TryParse(Path.GetFileName(dir), out pid) && !hosts.Exists(h => h.Id == pid) && File.Exists(dir + "/cmdline")
                    && File.ReadAllText(dir + "/cmdline").Contains("uwshost.exe\0" + PoolID))
                    Process.GetProcessById(pid).Kill();
            }
            // IsType requires exactly ApplicationException, not a subclass.
            Assert.IsType<ApplicationException>(error);
            Assert.StartsWith("No answer from the host process", error.Message);
        }

        [Fact]
        public void KillHostEndsHostAndMonitoring()
        {
            AppPoolControllerClient client = StartMonitor();
            Process host = Process.GetProcessById(client.hostProcess.Id);
            client.KillHost();
            Assert.True(host.WaitForExit(5000));
            // After KillHost, hostProcess stays null and port 8091 no longer answers.
            Thread.Sleep(1000); // Several check rounds: nothing starts a new host.
            Assert.Null(client.hostProcess);
            Assert.Null(Get(8091, "/one/"));
        }

        [Fact]
        public void ReloadLoadsNewAndChangedApplicationsAndUnloadsRemovedOnes()
        {
            AppPoolControllerClient client = StartMonitor();
            XDocument metabase = XDocument.Load(Metabase.MetabasePath);
            foreach (XElement app in metabase.Root.Elements("application"))
            {
                // Element takes only the first listen element of App One, so just that address
                // moves to 8094.
                if ((string)app.Attribute("name") == "Monitored App One")
                    app.Element("listen").SetAttributeValue("address", "http://localhost:8094/one/");
                if ((string)app.Attribute("name") == "Monitored App Two")
                    app.Remove();
            }
            metabase.Save(Metabase.MetabasePath);

            // The client gets the pool entry read after the save before it is told to reload.
            client.appPoolConfigData = Pool();
            client.TryToReloadApplicationsFromOutsideOfMonitoringLoop();
            Assert.Equal("Monitored App One", Get(8094, "/one/"));
            Assert.Null(Get(8091, "/one/"));
            Assert.Null(Get(8091, "/two/"));
        }

        [Fact]
        public void SuspendStopsOnlyThatApplication()
        {
            AppPoolControllerClient client = StartMonitor();
            client.SuspendApp(AppTwoID);
            Assert.Null(Get(8091, "/two/"));
            Assert.Equal("Monitored App One", Get(8091, "/one/"));
        }

        [Fact]
        public void StatusTextFollowsTheHostProcess()
        {
            AppPoolControllerClient client = new AppPoolControllerClient(Pool(), globalStop);
            // A client that has not started monitoring already reports this text.
            Assert.Equal("[Process never seen running]", client.GetHostProcessStatusUIText());
            client.StartMonitoring();
            Monitor(client);
            int pid = client.hostProcess.Id;
            Assert.Equal("Running, process ID=" + pid, client.GetHostProcessStatusUIText());
            client.FinishMonitoring(true); // The host unloads and ends by itself.
            Assert.True(client.hostProcess.WaitForExit(5000));
            // Exit code 0 means the host ended by itself after FinishMonitoring(true), not through
            // a kill.
            Assert.Equal(string.Format("Process ID={0}, Exited with code 0", pid), client.GetHostProcessStatusUIText());
        }
    }
}
