namespace UWSAppLocator
{
    public partial class Default
    {
        protected global::System.Web.UI.HtmlControls.HtmlImage ProggyImage2;

        protected global::System.Web.UI.WebControls.Label versionLabel;

        protected global::System.Web.UI.WebControls.HyperLink winExplorerLink;

        protected global::System.Web.UI.UserControl AspNetEnvironmentDiag1;
    }
}
