/*
 * A user control with an empty load handler, so its code-behind adds no behavior.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace WebApplicationTest
{
    public partial class AspNetEnvironmentDiag : System.Web.UI.UserControl
    {
        protected void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
