using System;
using System.Web.UI;
using UwsConfig = UWS.Configuration;

namespace UWSAppLocator
{
    public partial class Default : System.Web.UI.Page
    {
        /// <summary>
        /// Gets the UWS version.
        /// </summary>
        /// <value>The UWS version.</value>
        public string UwsVersion
        {
            get
            {
                string uwsVersion = UwsConfig.MsiHelper.GetProductVersion(UwsConfig.MsiHelper.GetUwsProductCode());

                if (string.IsNullOrEmpty(uwsVersion))
                {
                    uwsVersion = "[Not Installed]";
                }

                return uwsVersion;
            }
        }

        /// <summary>
        /// Handler for the <see cref="Page.Load"/> event.
        /// </summary>
        /// <param name="sender">The event sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            this.Master.FindControl("logoPanel").Visible = false;

            if (!this.Request.IsLocal)
            {
                this.winExplorerLink.NavigateUrl = string.Empty;
            }

            this.versionLabel.Text = this.UwsVersion;
        }
    }
}
