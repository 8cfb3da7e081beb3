namespace UWSAppLocator
{
    public partial class GoToApplication
    {
        protected global::System.Web.UI.WebControls.Label messageLabel;
    }
}
