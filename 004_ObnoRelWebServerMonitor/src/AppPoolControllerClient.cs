using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Channels;
using ObnoRel.WebServer.Core;
using System.Diagnostics;
using UWS.Configuration;
using System.Threading;
using System.Security;
using System.Security.Permissions;
using System.ServiceProcess;
using System.Security.Principal;
using UWS.MonitoringCommons;
using System.Timers;
using UWS.Framework;
using UWS.Logging;
using UWS.LowPrivilegeUtilities;
using System.Configuration.Install;


namespace ObnoRel.WebServer.Monitor
{
    internal class AppPoolControllerClient
    {
        internal HostProcessConfigEntry appPoolConfigData;
        private readonly WaitHandle globalStopSignal;

        /// <summary>
        /// Starts signalled, so StopRaised reads true and any wait on stopSignals returns at once
        /// until StartMonitoring resets it.
        /// </summary>
        private readonly ManualResetEvent quitMonitoringSignal = new ManualResetEvent(true);
        private readonly WaitHandle[] stopSignals;
        private Thread hostMonitoringThread;
        internal Process hostProcess;
        private IChannel hostClientRemotingChannel;
        private IAppPoolController appPoolControllerProxy;
        private DateTime lastTimePoolWasAlive = DateTime.MinValue;
        private object syncRoot = new object();
        private volatile bool finishedMonitoring;
        public AppPoolControllerClient ( HostProcessConfigEntry appPoolConfigData, WaitHandle globalStopSignal )
        {
            this.appPoolConfigData = appPoolConfigData;
            this.globalStopSignal = globalStopSignal;
            // Either the service-wide signal or this instance's quit signal ends waits on this
            // array; WaitAny returns the index of whichever fired.
            stopSignals = new WaitHandle[] { this.globalStopSignal, quitMonitoringSignal };
            hostMonitoringThread = new Thread(new ThreadStart(HostProcessMonitoringLoop));
            hostMonitoringThread.Name = string.Format("Host process monitoring thread for {0}", this.appPoolConfigData);
        }

        public DateTime LastTimePoolWasAlive
        {
            get
            {
                lock(syncRoot)
                    return lastTimePoolWasAlive;
            }
        }
        public bool WasEverAlive
        {
            get
            {
                // The lock is re-entrant, so reading LastTimePoolWasAlive, which locks syncRoot
                // again on the same thread, does not block.
                lock (syncRoot)
                    return LastTimePoolWasAlive != DateTime.MinValue;
            }
        }

        private bool StopRaised
        {
            get
            {
                // A zero timeout makes this a non-blocking poll of both signals.
                return WaitHandle.WaitAny(stopSignals, 0) != WaitHandle.WaitTimeout;
            }
        }

        public IAppPoolController GetControllerQuick ()
        {
            lock (syncRoot)
                return appPoolControllerProxy;
        }

        private void CheckHostHeartbeat ( bool keepTryingForAwhile )
        {
            lock (syncRoot)
            {
                if (appPoolConfigData == null)
                {
                    appPoolControllerProxy = null;
                    return;
                }
                // The heartbeat is one GetEnvironmentInfo call on the existing proxy; any
                // exception counts as a lost connection and falls through to reconnecting.
                if (appPoolControllerProxy != null) // Try the old connection first:
                    try
                    {
                        appPoolControllerProxy.GetEnvironmentInfo(); // Host process heartbeat test.
                        lastTimePoolWasAlive = DateTime.Now;
                        return;
                    }
                    catch
                    {
                        string logMessage = string.Format("Lost connection to existing host process for AppPool {0}", appPoolConfigData);
                        Trace.TraceWarning(logMessage);
                        EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", logMessage, EventLogEntryType.Information);
                    }
                // If this or LoadApplications throws, lastTimePoolWasAlive keeps its old value and
                // the exception reaches the caller.
                InstantiateHostControllerClient(keepTryingForAwhile, false); // Throws exception if unsuccessful.
                LoadApplications(true); //Throws exception if OK but partly failed. (Because UWS host returns warnings for part of the failed applications.
                lastTimePoolWasAlive = DateTime.Now;
            }
            string msg = string.Format("Successfully (re)started applications for host process {0}", appPoolConfigData);
            Trace.TraceInformation(msg);
            EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", msg, EventLogEntryType.Information);

        }

        internal void LoadApplications(bool startHttpListener)
        {
            try
            {
                List<ListenEndpoint> appLISbyID = new List<ListenEndpoint>(appPoolConfigData.Applications.Values);
                appPoolControllerProxy.StartNewAppsAndRestartChanged(appLISbyID.ToArray(), startHttpListener);
            }
            catch (Exception ex)
            {
                // Clearing the proxy makes the next heartbeat reconnect and reload instead of
                // reusing a connection whose application load failed.
                appPoolControllerProxy = null;
                Trace.TraceError("Failed to re-host {0} applications in new host process for {1} due to error \"{2}\".",
                    appPoolConfigData.Applications.Count, appPoolConfigData, ex.GetBaseException().Message);
                throw;
            }

        }
        /// <summary>
        /// Looks for a host process still running from before this monitor started, and adopts it
        /// into hostProcess if it answers and is not retired. Returns false on any failure.
        /// </summary>
        private bool GetAbandonedProcessInfo()
        {
            lock (syncRoot)
            {
                // Precondition: hostProcess must be null, or this throws.
                if (hostProcess != null)
                    throw new Exception(string.Format("Should try to look for an abandoned process for Host {0} because process information is already populated.", appPoolConfigData.HostID));
                IChannel channelabandoned = null;
                try
                {
                    channelabandoned =
                    MonitoringRemote.RegisterHostEmergencyClientChannel(appPoolConfigData.HostID);

                    IAppPoolController appPoolControllerProxy_ = MonitoringRemote.GetRemoteAppPoolInstance(channelabandoned);
                    ProcessEnvironment processEnv = appPoolControllerProxy_.GetEnvironmentInfo();
                    // A retired host is left alone and not adopted.
                    if (processEnv.HostProcessRetired)
                        return false;
                    Process process = Process.GetProcessById(processEnv.ProcessID);
                    if (process.HasExited)
                        return false;
                    this.hostProcess = process;
                    return true;
                }
                catch
                {
                    return false;
                }
                finally
                {
                    // The emergency channel is always unregistered, even when the probe throws,
                    // and errors from unregistering are ignored.
                    if (channelabandoned != null)
                    {
                        try
                        {
                            ChannelServices.UnregisterChannel(channelabandoned);
                        }
                        catch { };
                        channelabandoned = null;
                    }
                }
            }
        }

        /// <summary>
        /// Connects the main IPC channel to hostProcess and fetches its environment. Throws on
        /// failure. On success appPoolControllerProxy is set.
        /// </summary>
        private ProcessEnvironment InstantiateHostControllerClient(bool keepTryingForAwhile, bool doItEvenIfNotMonitoring)
        {
            appPoolControllerProxy = null;
            ProcessEnvironment processEnv = null;


            // In Recycle the new wrapper's quit signal is still set because its monitoring has not
            // started. Waiting on stopSignals would then end the retry loop after the first
            // attempt, so only the global signal is used.
            WaitHandle[] stopSignalList = doItEvenIfNotMonitoring ? new WaitHandle[] { globalStopSignal } : stopSignals;

            int hostProcessTimeoutSec = Properties.Settings.Default.HostProcessComTimeoutAfterStartSeconds;
            lock (syncRoot)
            {
                try
                {
                    // Establish a channel to the host process (if the channel is not present already). 
                    // The process may have died and may be one of AppPool process leftover from a previous instance
                    // of the monitor.
                    // Note. This is the regular channel, the one "for real", for the valid process. Not help me channel - for 
                    // checking whether there is a leftover process that we were not monitoring, because we've been restarted.
                    if (hostClientRemotingChannel == null)
                        hostClientRemotingChannel = MonitoringRemote.RegisterMainHostClientChannel(appPoolConfigData.HostID, hostProcess.Id);

                    // Query the host process for the environment data. 
                    DateTime startTimeUTC = DateTime.UtcNow;
                    // Retries every 250 ms until the timeout setting runs out. For example, a
                    // setting of 30 gives roughly 120 attempts, fewer if a stop signal fires.
                    double secondsElapsed = 0;
                    do // Once decided to keep trying don't keep trying outside the timeout window.
                    {
                        try
                        {
                            appPoolControllerProxy = MonitoringRemote.GetRemoteAppPoolInstance(hostClientRemotingChannel);

                            processEnv = appPoolControllerProxy.GetEnvironmentInfo();
                            Trace.TraceInformation("Successfully connected to host process {0}, using IPC channel \"{1}\" and got env data: {2}.",
                                appPoolConfigData, hostClientRemotingChannel.ChannelName, processEnv);
                            break; // OK, got it. 

                        }
                        catch (Exception ex)
                        {
                            string logMessage = string.Format
                                ("An attempt failed to establish connection with the host process {0}, using IPC channel \"{1}\", due to: {2}", appPoolConfigData, hostClientRemotingChannel.ChannelName, ex);
                            // Without keepTryingForAwhile, the first failed attempt is rethrown
                            // and there is no retry.
                            if (keepTryingForAwhile)
                                Trace.TraceWarning(logMessage);
                            else
                                throw;
                        }
                        secondsElapsed = (DateTime.UtcNow - startTimeUTC).TotalSeconds;

                    } while (secondsElapsed < hostProcessTimeoutSec && WaitHandle.WaitAny(stopSignalList, 250
                        /* Wait a little in case the host is still initializing. Also, this is a loop.*/) == WaitHandle.WaitTimeout);
                    // The retries ran out, or a stop signal ended them, without an answer.
                    if (processEnv == null)
                        throw new ApplicationException(string.Format("No answer from the host process within {0} seconds.", hostProcessTimeoutSec));
                }
                catch (Exception ex)
                {
                    appPoolControllerProxy = null;
                    Trace.TraceError("Failed to instantiate new host process for {0}, over IPC channel \"{1}\", due to error \"{2}\".",
                        appPoolConfigData, hostClientRemotingChannel == null ? string.Empty : hostClientRemotingChannel.ChannelName, ex.GetBaseException().Message);
                    throw;
                }
                // processEnv is non-null here: every failure inside the try rethrows, and the loop
                // ends without an answer only to throw.
                if (hostProcess == null) // This happens in the case where we reconnect to an abandoned host process
                {
                    try
                    {
                        hostProcess = Process.GetProcessById(processEnv.ProcessID);
                    }
                    catch { };
                }
            }
            if (hostProcess != null && processEnv != null)
            {
                // Guards against the channel reaching a different process than the one being
                // tracked.
                if (hostProcess.Id != processEnv.ProcessID)  // This may happen in a process abandoning situation, and checks 
                    //that somehow the master environment channel does not point to a different process.
                {
                    throw new ApplicationException(string.Format("Instantiated controller client in process {0} instead of process {1}.",
                        processEnv.ProcessID, hostProcess.Id));
                }
            }
            return processEnv;
        }





        /// <summary>
        /// Thread body. It first tries to adopt a leftover host, then polls until a stop signal
        /// fires, relaunching and re-checking the host each round.
        /// </summary>
        private void HostProcessMonitoringLoop()
        {
            // Catch all the possible marshalling and dead process condition exceptions from host process and
            // simply let this whole thing go on with host restart attempts. 

            bool criticalFlag = false;

            // First, try to reconnect to host if we are starting up after the monitor has been terminated.
            lock (syncRoot)
            {
                try
                {
                    // A leftover host is checked without retries. Any failure here is ignored, and
                    // the loop below starts a fresh process.
                    if (GetAbandonedProcessInfo())
                        CheckHostHeartbeat(false);
                }
                catch { }
            }

            int waitTime;
            bool relaunchedProcess;
            do
            {
                // Loop around and wait for a period of time or for the quit event. Either will break out to end this thread.
                //  Perform monitoring action. And clear relaunch flags if monitoring operation does not throw.


                lock (syncRoot)
                {
                    // Keep this before the StopRaised check, so a stop raised while launching
                    // skips the heartbeat.
                    relaunchedProcess = EnsureHostProcessIsRunning();
                    if (StopRaised)
                        break; // So we don't annoy the host process with "CheckHostHeartbeat" 
                               // and so that we don't maintain execution after "Close" () Exit()

                    if (relaunchedProcess)
                        criticalFlag = true; // So if the other actions fail, the thread and process are terminated.


                    // After a normal round, a heartbeat failure (already traced) is ignored: the
                    // next round checks the host again.
                    if (!criticalFlag)
                    {
                        try
                        {
                            CheckHostHeartbeat(false);
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        // After a relaunch, heartbeat failures are swallowed and criticalFlag
                        // stays true, so later rounds keep retrying with the full timeout until
                        // one succeeds.
                        try
                        {
                            CheckHostHeartbeat(true);
                            criticalFlag = false;
                        }
                        catch
                        {

                        }
                    }
                }


                // The configured delay is floored at 150 ms. For example, a setting of 0 still
                // waits 150 ms.
                waitTime = Math.Max(Properties.Settings.Default.HostProcessCheckDelayMillisec, 150);
            } while (WaitHandle.WaitAny(stopSignals, waitTime /* Wait a little in case the host is still initializing. Also, this is a loop.*/) == WaitHandle.WaitTimeout);
            // On exit the listeners are stopped and the host is told to unload. Errors are ignored
            // because the host may already be gone.
            lock (syncRoot)
            {
                IAppPoolController appPoolProxy = GetControllerQuick();
                if (appPoolProxy != null)
                {
                    try
                    {
                        appPoolProxy.StopHttpListerners();
                        appPoolProxy.PrepareForUnload();
                    }
                    catch { };
                }
            }

            // This runs outside the try, so an error from unregistering the channel escapes the
            // thread.
            CleaupClientChannel();
        }

        private void CleaupClientChannel()
        {
            lock (syncRoot)
            {

                if (hostClientRemotingChannel != null)
                {
                    ChannelServices.UnregisterChannel(hostClientRemotingChannel);
                    hostClientRemotingChannel = null;
                }
            }
        }


        internal void StartMonitoring()
        {
            // A Thread object cannot be started twice, so monitoring is one-shot per instance.
            if (finishedMonitoring)
                throw new Exception("Cannot restart monitoring after it was finished.");
            // This must happen before Start. Otherwise the thread sees the initially set quit
            // signal and exits immediately.
            this.quitMonitoringSignal.Reset(); // So the monitoring thread gets traffic to work.
            this.hostMonitoringThread.Start();
        }

        internal void FinishMonitoring(bool waitToExit)
        {
            finishedMonitoring = true;
            this.quitMonitoringSignal.Set();
            if (waitToExit)
                this.hostMonitoringThread.Join();
        }


        /// <summary>
        /// Returns true only when a new process was launched. A dead or unreadable process is
        /// discarded along with its channel first, because the channel is tied to the old process
        /// ID.
        /// </summary>
        private bool EnsureHostProcessIsRunning()
        {
            lock (syncRoot)
            {
                if (hostProcess != null)
                {
                    try
                    {
                        hostProcess.Refresh();
                        if (!hostProcess.HasExited)
                            return false; // It's running OK.
                    }
                    catch
                    {
                    }
                }
                hostProcess = null;
                CleaupClientChannel();
                // No new process is launched once stopping has begun.
                if (StopRaised)
                    return false;
                hostProcess = StartNewHostProcess(appPoolConfigData);
                return true;
            }
        }

        /// <summary>
        /// Any launch failure calls Environment.Exit, ending the whole service rather than
        /// returning to the caller.
        /// </summary>
        private static Process StartNewHostProcess(HostProcessConfigEntry hostConfig)
        {
            Process process = null;
            string defaultRegistrarPathSafely = AppPoolRegistrationHelper.GetDefaultRegistrarPathSafely(hostConfig.HostType);


            // For a non-interactive service with the NetworkService identity, the process is
            // started through the low-privilege helper service, and only its PID comes back.
            if (!Environment.UserInteractive && hostConfig.Identity == ProcessIdentity.NetworkService)
            {
                string cmdLineArgs = hostConfig.HostID.ToString();
                try
                {
                    ProcessHelper aProcessHelper = ProcessHelper.CreateHostedInstance(MonitorService.lowPrivServiceIpcClientChannel);
                    int pid = aProcessHelper.StartProcess(defaultRegistrarPathSafely, cmdLineArgs);
                    process = Process.GetProcessById(pid);
                }
                catch (Exception ex)
                {
                    string message = string.Format("Failed to start host process under Network Service user account. UWS.LowPrivilegeUtilities service may not be running." +
                        "Attempted path and command line are:\r\n\"{0} {1}\".\r\n" +
                        "Error: " +
                        "{2}", defaultRegistrarPathSafely, cmdLineArgs, ex);
                    EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", message, EventLogEntryType.Error);
                    Trace.TraceError(message);
                    Environment.Exit(1);
                    return null;
                }
            }
            else
            {

                process = new Process();
                process.StartInfo.FileName = defaultRegistrarPathSafely;
                // The registrar path can be null for an unknown host type.
                if (process.StartInfo.FileName == null)
                {
                    string message = string.Format("Host process EXE path for {0} is not known.", hostConfig.HostType);
                    EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", message, EventLogEntryType.Error);
                    Environment.Exit(1);
                    return process;
                }
                process.StartInfo.UseShellExecute = Environment.UserInteractive; // This allows .Net to set special priviledge token 
                //when logon is logon = interactive.
                process.StartInfo.CreateNoWindow = !Environment.UserInteractive;
                process.StartInfo.Arguments = hostConfig.HostID.ToString();
                try
                {
                    if (!process.Start())
                    {
                        string message = string.Format("Failed to start host process \"{0} {1}\".", process.StartInfo.FileName, process.StartInfo.Arguments);
                        EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", message, EventLogEntryType.Error);
                        Trace.TraceError(message);
                        Environment.Exit(1);
                    }
                }
                catch (Exception ex)
                {
                    string message = string.Format("Failed to start host process \"{0} {1}\" due to\r\n{2}", process.StartInfo.FileName,
                        process.StartInfo.Arguments, ex);
                    EventLog.WriteEntry("ObnoRel Web Server Monitoring Service", message, EventLogEntryType.Error);
                    Trace.TraceError(message);
                    Environment.Exit(1);
                }
            }
            return process;
        }








        /// <summary>
        /// Recycle order: start the new host, connect to it, and load its applications with
        /// listeners off. Then stop the old listeners, start the new ones, and only then unload and
        /// stop monitoring the old host. This keeps the gap without listeners short.
        /// </summary>
        public AppPoolControllerClient Recycle()
        {
            return Recycle(this.appPoolConfigData);
        }
        public AppPoolControllerClient Recycle(HostProcessConfigEntry newHostConfig)
        {
            string processIDOld = hostProcess == null ? "[None]" : hostProcess.Id.ToString();
            EventLog.WriteEntry("ObnoRel Web Server Monitoring Service",
                    string.Format("About to recycle host with process ID={0}\r\n{1}\r\n\r\nand start\r\n\r\n{2}.",
                    processIDOld, this.appPoolConfigData, newHostConfig), EventLogEntryType.Information);
            try
            {
                // 1.1 Create new client wrapper for the backend host.
                AppPoolControllerClient newWrapper = new AppPoolControllerClient(newHostConfig, this.globalStopSignal);

                // 1.3 Start the new host process.
                ProcessEnvironment processEnv = null;
                newWrapper.hostProcess = StartNewHostProcess(newHostConfig);
                if (newWrapper.hostProcess.HasExited)
                    throw new ApplicationException(string.Format("Failed to start new process when recycling {0} host.",
                        newHostConfig.HostID));
               

                processEnv = newWrapper.InstantiateHostControllerClient(true, true);  // This application IPC channel based on process ID.  Internally 
                                                                                      // calls GetEnvironmentInfo() to get a feedback from the host.

                // OK, live host process is created. 
                if (hostProcess != null && processEnv.ProcessID == hostProcess.Id)  // This may happen in a process abandoning situation, and checks 
                    //that somehow the master environment channel does not point to a different process.
                {
                    throw new ApplicationException(string.Format("Failed to switch main comm channel over to the new host process."));
                }

                newWrapper.LoadApplications(false); // LoadApps but HTTP listener is started after the old host process is killed off.
                if (this.appPoolControllerProxy != null)
                {
                    this.appPoolControllerProxy.StopHttpListerners();
                }
                // If this throws, the old listeners stay stopped and the exception propagates
                // after logging.
                newWrapper.appPoolControllerProxy.StartHttpListeners(); //throws if HTTP server failed to start for some reason -  let caller handle.

                // Begin monitoring the newly launched process.
                newWrapper.StartMonitoring();


                // Shut off monitoring entirely on the old process: close HTTP listener, stop monitoring. 
                if (appPoolControllerProxy != null)
                    appPoolControllerProxy.PrepareForUnload();
                // This blocks until the old monitoring thread exits. That thread also stops the
                // old listeners and unregisters the old channel.
                this.FinishMonitoring(true);

                lock (syncRoot)
                {
                    // After this, this instance no longer tracks the old process: KillHost returns
                    // early, and the status text reports no process.
                    hostProcess = null;
                }

                string strProcessEnv = processEnv == null ? "[No Data]" : processEnv.ToString();
                EventLog.WriteEntry("ObnoRel Web Server Monitoring Service",
                    string.Format("Successfully recycled host with process ID={0}\r\n{1}\r\n\r\nand started" +
                    " host with Pool ID={2:B} and reported environment:\r\n\r\n{3}.",
                    processIDOld, this.appPoolConfigData, newHostConfig.HostID, strProcessEnv), EventLogEntryType.Information);
                return newWrapper;
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("ObnoRel Web Server Monitoring Service",
                    string.Format("Failed to recycle host with process ID={0}\r\n{1}\r\n\r\nand start\r\n\r\n{2}.\r\nError:\r\n{3}",
                    processIDOld, this.appPoolConfigData, newHostConfig, ex), EventLogEntryType.Error);
                throw;
            }
        }

        public void KillHost()
        {
            lock (syncRoot)
            {
                // This does not wait for the thread, because the thread needs syncRoot, which is
                // held here, and joining would deadlock.
                FinishMonitoring(false); // Ask monitoring thread to stop.
                if (this.hostProcess == null)
                    return;
                try
                {
                    try
                    {
                        // Refresh discards cached state so HasExited is current. Errors from an
                        // already-gone process are ignored.
                        hostProcess.Refresh(); // see if it has not exited already.
                        if (!hostProcess.HasExited)
                            hostProcess.Kill();
                    }
                    catch { }
                }
                finally
                {
                    // The reference is dropped even if killing failed, so monitoring does not
                    // track this process again.
                    hostProcess = null;
                }
            }
        }

        public void TryToReloadApplicationsFromOutsideOfMonitoringLoop()
        {
            lock (syncRoot)
            {
                IAppPoolController controllerProxy = GetControllerQuick();
                if (controllerProxy == null)
                    return;
                try
                {
                    // Removed applications are unloaded before new or changed ones start. Failures
                    // are silently ignored.
                    ListenEndpoint[] listenInfoList = new List<ListenEndpoint>(this.appPoolConfigData.Applications.Values).ToArray();

                    controllerProxy.UnloadRemovedApps(listenInfoList);
                    controllerProxy.StartNewAppsAndRestartChanged(listenInfoList, true);

                }
                catch
                {
                }
            }
        }

        public string GetHostProcessStatusUIText()
        {
            // hostProcess is read once, without the lock: a relaunch, recycle or kill may replace it
            // meanwhile.
            Process process = this.hostProcess;
            if (process == null)
                return "[Process never seen running]";
            if (process.HasExited)
                return string.Format("Process ID={0}, Exited with code {1}", process.Id, process.ExitCode);
            return string.Format("Running, process ID={0}", process.Id);
        }


        /// <summary>
        /// Does nothing when no host is connected. Remote errors are ignored.
        /// </summary>
        public void SuspendApp(Guid appOrRedirID)
        {
            lock (syncRoot)
            {
                IAppPoolController controllerProxy = GetControllerQuick();
                if (controllerProxy == null)
                    return;
                try
                {
                    controllerProxy.SuspendApplication(appOrRedirID);
                }
                catch
                {
                }
            }
        }

    }
}
