namespace ObnoRel.WebServer.Monitor.Properties
{
    /// <summary>
    /// The monitor's application settings (app.config, section applicationSettings).
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// How long to keep trying to reach a host process after it was started.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("30")]
        public int HostProcessComTimeoutAfterStartSeconds
        {
            get { return (int)this["HostProcessComTimeoutAfterStartSeconds"]; }
        }

        /// <summary>
        /// The pause between two checks of a host process.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1000")]
        public int HostProcessCheckDelayMillisec
        {
            get { return (int)this["HostProcessCheckDelayMillisec"]; }
        }
    }
}
