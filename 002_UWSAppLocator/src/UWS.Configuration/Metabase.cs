using System;
using System.Configuration;
using System.IO;
using System.Xml.Linq;

namespace UWS.Configuration
{
    /// <summary>
    /// The registry of web applications (and host pools): one plain XML file, whose path the
    /// appSettings key "MetabasePath" of the running program's configuration gives
    /// (a relative path is taken from the program's base directory).
    /// </summary>
    public static partial class Metabase
    {
        /// <summary>
        /// The appSettings key that holds the metabase file path.
        /// </summary>
        public const string MetabasePathSettingName = "MetabasePath";

        /// <summary>
        /// Gets the full path of the metabase file.
        /// </summary>
        public static string MetabasePath
        {
            get
            {
                string path = ConfigurationManager.AppSettings[MetabasePathSettingName];
                if (string.IsNullOrEmpty(path))
                {
                    throw new ConfigurationErrorsException(string.Format("The appSettings key \"{0}\" is not set.", MetabasePathSettingName));
                }
                return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path));
            }
        }

        /// <summary>
        /// Reads the metabase file.
        /// </summary>
        internal static XElement Load()
        {
            return XDocument.Load(MetabasePath).Root;
        }

        /// <summary>
        /// Finds a registered web application.
        /// </summary>
        /// <param name="appID">The application ID.</param>
        /// <returns>The application's entry, or null when no application has that ID.</returns>
        public static WebAppConfigEntry FindApplication(Guid appID)
        {
            foreach (XElement app in Load().Elements("application"))
            {
                if (new Guid((string)app.Attribute("id")) != appID)
                {
                    continue;
                }

                WebAppConfigEntry entry = new WebAppConfigEntry();
                entry.ApplicationName = (string)app.Attribute("name");
                entry.DefaultRedirectionUrl = (string)app.Attribute("defaultRedirectionUrl");
                foreach (XElement listen in app.Elements("listen"))
                {
                    entry.ListenAddresses.Add(new ListenAddress((string)listen.Attribute("address")));
                }
                return entry;
            }
            return null;
        }
    }
}
