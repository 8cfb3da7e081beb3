using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Web;
using System.Web.Services;
using UwsConfig = UWS.Configuration;

namespace CassiniExplorer
{
    /// <summary>
    /// Ultimo WebServer Configuration Service.
    /// </summary>
    [WebService(Namespace = "http://ObnoRel.com/CassiniConfiguration/",
    Description = "Cassini Web Server Configuration Service")]
    public class CassiniConfigurationService : System.Web.Services.WebService
    {
        public CassiniConfigurationService()
        {
            //CODEGEN: This call is required by the ASP.NET Web Services Designer
            InitializeComponent();
        }

        /// <summary>
        /// Please use 'string[] GetApplicationUrls(Guid applicationID)' instead.
        /// </summary>
        /// <param name="applicationID"></param>
        /// <returns></returns>
        [WebMethod]
        [Obsolete("Please use 'string[] GetApplicationUrls(Guid applicationID, int[] portPreference)' instead.")]
        public string GetApplicationUrl(Guid applicationID)
        {
            UwsConfig.WebAppConfigEntry webAppConfig = UwsConfig.Metabase.FindApplication(applicationID);
            if (webAppConfig == null)
            {
                return null;
            }

            HttpRequest req = this.Context.Request;
            return webAppConfig.GetExplorerDefaultRedirectionUrl(req.Url.Host, req.Url.Port, null, null, this.DefaultPortPreferences(), true);
        }

        /// <summary>
        /// Please use 'int[] GetApplicationPorts(Guid applicationID)' instead.
        /// </summary>
        /// <param name="applicationID"></param>
        /// <returns></returns>
        [WebMethod]
        [Obsolete("Please use 'int[] GetApplicationPorts(Guid applicationID)' instead.")]
        public int GetApplicationPort(Guid applicationID)
        {
            List<int> portList = this.GetApplicationPortsInternal(applicationID);
            if (portList == null || portList.Count == 0)
            {
                return -1;
            }

            foreach (int p in this.DefaultPortPreferences())
            {
                if (portList.Contains(p))
                {
                    return p;
                }
            }
            return portList[0];
        }

        /// <summary>
        /// Returns the URLs that can be used to navigate/start this app. in Internet Explorer. 
        /// Use these URLs to start the app.
        /// </summary>
        /// <param name="applicationID">The UWS web app. ID to look up.</param>
        /// <returns>An array of redirection URLs ("http://localhost/admin/explorer/default.aspx?appID=....").</returns>
        [WebMethod]
        public string[] GetApplicationUrls(Guid applicationID)
        {
            UwsConfig.WebAppConfigEntry webAppConfig = UwsConfig.Metabase.FindApplication(applicationID);
            if (webAppConfig == null)
            {
                return null;
            }

            HttpRequest req = this.Context.Request;
            return webAppConfig.GetAllExplorerRedirectionUrls(req.Url.Host, null, null);
        }

        /// <summary>
        /// Gets all ports defined as preferred for a given application ID (for instance, for testing).
        /// </summary>
        /// <param name="applicationID">The UWS web app. ID to look up.</param>
        /// <returns>An array of port numbers.</returns>
        [WebMethod]
        public int[] GetApplicationPorts(Guid applicationID)
        {
            return PortListToArray(GetApplicationPortsInternal(applicationID));
        }

        private int[] DefaultPortPreferences()
        {
            int[] defaultGoodPorts = new int[4] { 80, 443, 8080, 0 };
            defaultGoodPorts[3] = HttpContext.Current.Request.Url.Port;
            return defaultGoodPorts;
        }

        private static int[] PortListToArray(List<int> portList)
        {
            if (portList == null || portList.Count == 0)
            {
                return new int[0];
            }
            int[] sortedPorts = portList.ToArray();
            Array.Sort(sortedPorts);
            return sortedPorts;
        }        
        
        private List<int> GetApplicationPortsInternal(Guid applicationID)
        {
            UwsConfig.WebAppConfigEntry webAppConfig = UwsConfig.Metabase.FindApplication(applicationID);
            if (webAppConfig == null)
            {
                return null;
            }

            if (webAppConfig.ListenAddresses.Count == 0)
            {
                return null;
            }

            List<int> portList = new List<int>();

            foreach (UwsConfig.ListenAddress la in webAppConfig.ListenAddresses)
            {
                string listenAddress = la.RawAddress;
                string port = listenAddress.Substring(listenAddress.LastIndexOf(':') + 1).Split('/')[0];
                if (port.EndsWith("/"))
                {
                    port = port.TrimEnd('/');
                }
                int p = int.Parse(port);
                if (!portList.Contains(p))
                {
                    portList.Add(p);
                }
            }

            return portList;
        }

        #region Component Designer generated code
        
        //Required by the Web Services Designer 
        private System.ComponentModel.IContainer components = null;
        
        private void InitializeComponent()
        {
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if(disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
		
        #endregion
    }
}
