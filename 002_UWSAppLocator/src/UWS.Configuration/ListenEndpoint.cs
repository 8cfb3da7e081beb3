using System;

namespace UWS.Configuration
{
    /// <summary>
    /// What a host process needs to serve one application: its ID, name and listen addresses.
    /// Passed by value to the host process.
    /// </summary>
    [Serializable]
    public class ListenEndpoint
    {
        public Guid ApplicationID { get; set; }

        public string ApplicationName { get; set; }

        /// <summary>
        /// The raw listen addresses, such as "http://*:8091/app/".
        /// </summary>
        public string[] Addresses { get; set; }

        public override string ToString()
        {
            return string.Format("{0} {1:B} at {2}", ApplicationName, ApplicationID, string.Join(" ", Addresses));
        }
    }
}
