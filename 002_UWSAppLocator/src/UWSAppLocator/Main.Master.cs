using System;
using System.Web.UI;

namespace UWSAppLocator
{
    public partial class Main : MasterPage
    {
        /// <summary>
        /// Handler for the <see cref="Page.Load"/> event.
        /// </summary>
        /// <param name="sender">The event sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            this.ProggyImage.Src = string.Format("{0}/Images/UWS.png", this.Request.ApplicationPath.TrimEnd('/'));
        }
    }
}
