using System;
using System.IO;

namespace UWS.Configuration
{
    /// <summary>
    /// Finds the host process executable registered for a host type.
    /// </summary>
    public static class AppPoolRegistrationHelper
    {
        /// <summary>
        /// Returns the full path of the host process executable of a host type: "&lt;host type&gt;.exe" in the
        /// program's base directory; null when there is none or the type cannot make a path.
        /// </summary>
        public static string GetDefaultRegistrarPathSafely(string hostType)
        {
            try
            {
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, hostType + ".exe");
                return File.Exists(path) ? path : null;
            }
            catch
            {
                return null;
            }
        }
    }
}
