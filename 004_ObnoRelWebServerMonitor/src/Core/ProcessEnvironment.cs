using System;

namespace ObnoRel.WebServer.Core
{
    /// <summary>
    /// What a host process reports about itself.
    /// </summary>
    [Serializable]
    public class ProcessEnvironment
    {
        public Guid HostID { get; set; }

        public int ProcessID { get; set; }

        /// <summary>
        /// Gets or sets whether the host was told to unload and is ending; a retired host is not adopted.
        /// </summary>
        public bool HostProcessRetired { get; set; }

        public override string ToString()
        {
            return string.Format("host {0:B}, process ID={1}{2}", HostID, ProcessID, HostProcessRetired ? ", retired" : string.Empty);
        }
    }
}
