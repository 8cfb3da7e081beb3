using System;
using UWS.Configuration;

namespace ObnoRel.WebServer.Core
{
    /// <summary>
    /// The control interface a host process serves to the monitor over IPC.
    /// </summary>
    public interface IAppPoolController
    {
        /// <summary>
        /// Describes the host process; the monitor's heartbeat.
        /// </summary>
        ProcessEnvironment GetEnvironmentInfo();

        /// <summary>
        /// Loads the applications not yet loaded and restarts those whose endpoints changed;
        /// starts the HTTP listeners too when startHttpListener is true.
        /// </summary>
        void StartNewAppsAndRestartChanged(ListenEndpoint[] applications, bool startHttpListener);

        /// <summary>
        /// Unloads the loaded applications missing from the given list.
        /// </summary>
        void UnloadRemovedApps(ListenEndpoint[] applications);

        /// <summary>
        /// Starts listening on the endpoints of the loaded applications; throws when a listener cannot start.
        /// </summary>
        void StartHttpListeners();

        void StopHttpListerners();

        /// <summary>
        /// Retires the host: it stops serving, unloads its applications and ends.
        /// </summary>
        void PrepareForUnload();

        /// <summary>
        /// Stops serving one application until it is loaded again.
        /// </summary>
        void SuspendApplication(Guid appOrRedirID);
    }
}
