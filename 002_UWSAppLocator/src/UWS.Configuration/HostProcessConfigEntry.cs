using System;
using System.Collections.Generic;

namespace UWS.Configuration
{
    /// <summary>
    /// A host pool of the metabase: one host process serving the applications assigned to the pool.
    /// </summary>
    public class HostProcessConfigEntry
    {
        private readonly Dictionary<Guid, ListenEndpoint> applications = new Dictionary<Guid, ListenEndpoint>();

        public Guid HostID { get; set; }

        /// <summary>
        /// Gets or sets the host type, which names the host process executable.
        /// </summary>
        public string HostType { get; set; }

        public ProcessIdentity Identity { get; set; }

        /// <summary>
        /// Gets the pool's applications by application ID.
        /// </summary>
        public Dictionary<Guid, ListenEndpoint> Applications
        {
            get { return this.applications; }
        }

        public override string ToString()
        {
            return string.Format("pool {0:B} ({1}, {2}, {3} applications)", HostID, HostType, Identity, applications.Count);
        }
    }
}
