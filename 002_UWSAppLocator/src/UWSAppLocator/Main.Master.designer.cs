namespace UWSAppLocator
{
    public partial class Main
    {
        protected global::System.Web.UI.WebControls.ContentPlaceHolder head;

        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::System.Web.UI.WebControls.Panel logoPanel;

        protected global::System.Web.UI.HtmlControls.HtmlImage ProggyImage;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder siteHeaderContentPlaceHolder;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder ContentPlaceHolder1;
    }
}
