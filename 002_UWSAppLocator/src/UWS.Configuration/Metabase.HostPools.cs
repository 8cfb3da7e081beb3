/*
 * Builds the host pools from one read of the metabase: each hostPool element becomes a
 * HostProcessConfigEntry, and every application element whose pool attribute names that pool's ID
 * is added to it as a ListenEndpoint.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace UWS.Configuration
{
    public static partial class Metabase
    {
        /// <summary>
        /// Reads the host pools: each &lt;hostPool id type identity&gt; with the applications whose "pool" attribute names it.
        /// </summary>
        public static List<HostProcessConfigEntry> GetHostPools()
        {
            // The file is read again on every call, so each call reflects the file as it is now.
            XElement root = Load();
            List<HostProcessConfigEntry> pools = new List<HostProcessConfigEntry>();
            foreach (XElement pool in root.Elements("hostPool"))
            {
                HostProcessConfigEntry entry = new HostProcessConfigEntry();
                entry.HostID = new Guid((string)pool.Attribute("id"));
                entry.HostType = (string)pool.Attribute("type");
                // Matching ignores case, so "networkservice" gives NetworkService; a missing or
                // unknown identity throws.
                entry.Identity = (ProcessIdentity)Enum.Parse(typeof(ProcessIdentity), (string)pool.Attribute("identity"), true);
                // Every pool scans all applications.
                foreach (XElement app in root.Elements("application"))
                {
                    string poolID = (string)app.Attribute("pool");
                    // Comparing parsed GUIDs lets "{...}" and bare, upper- and lower-case forms of
                    // one ID match.
                    if (poolID == null || new Guid(poolID) != entry.HostID)
                    {
                        continue;
                    }

                    List<string> addresses = new List<string>();
                    foreach (XElement listen in app.Elements("listen"))
                    {
                        addresses.Add((string)listen.Attribute("address"));
                    }

                    ListenEndpoint endpoint = new ListenEndpoint();
                    endpoint.ApplicationID = new Guid((string)app.Attribute("id"));
                    endpoint.ApplicationName = (string)app.Attribute("name");
                    endpoint.Addresses = addresses.ToArray();
                    // Two applications with the same ID in one pool make Add throw.
                    entry.Applications.Add(endpoint.ApplicationID, endpoint);
                }
                pools.Add(entry);
            }
            return pools;
        }
    }
}
