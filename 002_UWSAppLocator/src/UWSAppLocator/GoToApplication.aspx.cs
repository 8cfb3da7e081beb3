/*
 * Works out which registered web application a request is aimed at and sends the browser there, or
 * explains in messageLabel why it can't. Page_Load first reads the application ID, any port list
 * and a start path from the path info. Only if that gives no ID does it fall back to request
 * parameters. Once an ID is found and the port list is filled, GetApplicationUrl looks the ID up
 * in the metabase and either picks one redirection URL or builds an error message. The init
 * methods fill the instance fields that GetApplicationUrl then reads.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.UI;
using UwsConfig = UWS.Configuration;

namespace UWSAppLocator
{
    public partial class GoToApplication : Page
    {
        #region Fields (8) 

        /// <summary>
        /// Tried in this order; the first key whose value parses as a Guid wins.
        /// </summary>
        private static readonly string[] appIdQsKeys = { "appid", "appguid" };
        /// <summary>
        /// A comma- or semicolon-separated port list; once present, the key is kept out of the
        /// forwarded query string.
        /// </summary>
        private const string redirPortParamName = "redirports";
        /// <summary>
        /// Both slash kinds split the path info, so a backslash also ends a segment.
        /// </summary>
        private static readonly char[] pathInfoSeparators = { '/', '\\' };

        /// <summary>
        /// Stays null until path info or a parameter yields a parseable Guid; Page_Load stops with
        /// a message if it is still null.
        /// </summary>
        private Guid? appID = null;
        /// <summary>
        /// Ports in priority order, passed to GetExplorerDefaultRedirectionUrl; filled with the
        /// default ports when nothing was parsed.
        /// </summary>
        private List<int> redirPorts = new List<int>();
        /// <summary>
        /// Path after the ID segment; an empty string means no start path was given.
        /// </summary>
        private string startUrl = string.Empty;
        /// <summary>
        /// Parameter names this page has used up; they are matched case-insensitively and not
        /// forwarded to the application.
        /// </summary>
        private List<string> excludedParamNames = new List<string>();
        /// <summary>
        /// Set only after a successful metabase lookup, so earlier messages show the GUID instead
        /// of the name.
        /// </summary>
        private string appName = string.Empty;

        #endregion Fields 

        #region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the <see cref="GoToApplication"/> class.
        /// </summary>
        public GoToApplication()
            : base()
        {
        }

        #endregion Constructors 

        #region Methods (9) 


        // Private Methods (8) 

        private string GetAppIDUIString(Guid appID)
        {
            if (!string.IsNullOrEmpty(appName))
            {
                return appName;
            }

            // The "B" format wraps the GUID in braces, and it is then upper-cased for display.
            return appID.ToString("B").ToUpperInvariant();
        }

        /// <summary>
        /// Gets the application URL.
        /// </summary>
        /// <returns></returns>
        internal string GetApplicationUrl()
        {
            // Value throws if appID is null, so callers must have set it; Page_Load checks this
            // first.
            Guid theAppID = this.appID.Value;
            if (theAppID == Guid.Empty)
            {
                // An empty Guid parses without error but cannot name a registered application.
                this.messageLabel.Text = string.Format(Resources.InvalidAppID, theAppID);
                return null;
            }

            UwsConfig.WebAppConfigEntry appEntry = UwsConfig.Metabase.FindApplication(theAppID);
            if (appEntry == null)
            {
                this.messageLabel.Text = string.Format(Resources.AppNotRegistered, theAppID);
                return null;
            }
            // Stored before the error paths below, so their messages can show the name.
            this.appName = appEntry.ApplicationName;

            string userQueryString = this.GetUserQueryString(this.excludedParamNames);

            // A non-empty result is used directly; the port list sets which endpoint is preferred.
            string redirectUrl = appEntry.GetExplorerDefaultRedirectionUrl(this.Request.Url.Host, this.Request.Url.Port, startUrl, userQueryString, this.redirPorts.ToArray(), false);
            if (!string.IsNullOrEmpty(redirectUrl))
            {
                return redirectUrl;
            }

            // The fallback lists every URL: exactly one is used, while none or several give a
            // message instead.
            string[] redirectUrls = appEntry.GetAllExplorerRedirectionUrls(this.Request.Url.Host, startUrl, userQueryString);
            if (redirectUrls == null || redirectUrls.Length == 0)
            {
                // The application has no endpoints.
                this.messageLabel.Text = string.Format(Resources.AppHasNoEndpoints, HttpUtility.HtmlEncode(this.GetAppIDUIString(theAppID)));
                return null;
            }

            if (redirectUrls.Length > 1)
            {
                // More than one endpoint, but no default.
                StringBuilder msg = new StringBuilder();
                // Values are HTML-encoded because the label's text is written out as markup.
                msg.AppendFormat(Resources.NotDefaultRedirectionUrl, HttpUtility.HtmlEncode(this.GetAppIDUIString(theAppID)), redirectUrls.Length, HttpUtility.HtmlEncode(this.Request.Url.Authority));
                msg.Append("<ul>");
                foreach (string otherUrl in redirectUrls)
                {
                    // Each URL is encoded once and used as both the href and the link text.
                    msg.AppendFormat("<li><a href='{0}'>{0}</a></li>\r\n", HttpUtility.HtmlEncode(otherUrl));
                }
                msg.Append("</ul>");
                this.messageLabel.Text = msg.ToString();
                return null;
            }

            return redirectUrls[0];
        }

        /// <summary>
        /// Returns an array containing the preferred ports to access the 
        /// WebApp on when the IIS ObnoRel proxy dll picks the redirection 
        /// target URL.
        /// </summary>
        /// <returns></returns>
        private int[] GetDefaultGoodPorts()
        {
            int[] defaultGoodPorts = new int[4] { 80, 443, 8080, 0 };
            // Slot 3 becomes the current request's port, so a request on 8081 gives {80, 443,
            // 8080, 8081}.
            defaultGoodPorts[3] = this.Request.Url.Port;
            return defaultGoodPorts;
        }

        private void GetPortsFromParams()
        {
            string redirParam = this.Request.Params[redirPortParamName]; // "redirports"
            if (string.IsNullOrEmpty(redirParam))
            {
                return;
            }
            // The key is excluded even if none of its entries parse.
            this.excludedParamNames.Add(redirPortParamName);
            // For example "8080; 8443,x" adds 8080 and 8443; entries that don't parse are skipped
            // silently.
            foreach(string p in redirParam.Split(',', ';'))
            {
                int port;
                if (int.TryParse(p.Trim(), out port))
                {
                    this.redirPorts.Add(port);
                }
            }
        }

        private void InitFromParams()
        {
            foreach (string key in appIdQsKeys)
            {
                string guidParam = this.Request.Params[key];
                if (!string.IsNullOrEmpty(guidParam))
                {
                    try
                    {
                        // The Guid constructor throws on malformed text; the catch moves on to the
                        // next key, and the break after a success stops the search.
                        this.appID = new Guid(guidParam);
                        this.excludedParamNames.Add(key);
                    }
                    catch
                    {
                        continue;
                    }
                    break;
                }
            }

            // Ports are read whether or not an ID was found.
            this.GetPortsFromParams();
        }

        private void InitFromPathInfo()
        {
            // Leading slashes are trimmed, so "/guid,8080/default.aspx" starts with the ID
            // segment.
            string theInfo = this.Request.PathInfo.TrimStart('/');
            if (string.IsNullOrEmpty(theInfo))
            {
                return;
            }
            // theInfo: (1) 1a5bf18d-983a-42ad-8e4a-2d217d70b8a3,8080,8443/        
            // theInfo: (2) e570f62d-8af3-4d47-b022-a8cd919ce13b/default.aspx
            // theInfo: (3) R&D/SimpleViewState/default.aspx

            string[] levels = theInfo.Split(pathInfoSeparators);
            // The value starts with the ID segment, so an empty first segment (such as a leading
            // backslash) means there is no ID.
            if (levels.Length < 1 || string.IsNullOrEmpty(levels[0]))
            {
                return;
            }

            string[] levelOneParts = levels[0].Split(',');
            if (levelOneParts.Length < 1 || string.IsNullOrEmpty(levelOneParts[0]))
            {
                return;
            }
            string appIDStr = Server.UrlDecode(levelOneParts[0]);
            // appIDStr: (2) e570f62d-8af3-4d47-b022-a8cd919ce13b            

            Guid parsedAppID;
            // A first segment that is not a GUID, as in example (3), leaves appID null, so
            // Page_Load falls back to parameters.
            if (!Guid.TryParse(appIDStr, out parsedAppID))
            {
                return;
            }
            this.appID = parsedAppID;

            // Comma parts after the ID are ports; parts that aren't numbers are ignored.
            for (int ridx = 1; ridx < levelOneParts.Length; ridx++)
            {
                int portVal;
                if (int.TryParse(levelOneParts[ridx], out portVal))
                {
                    this.redirPorts.Add(portVal);
                }
            }
            // port: (1) [8080, 8443]

            StringBuilder restOfPath = new StringBuilder();
            for (int lidx = 1; lidx < levels.Length; lidx++)
            {
                // Empty segments are dropped except the last, so a trailing slash survives:
                // example (1) yields startUrl "/".
                if (!string.IsNullOrEmpty(levels[lidx]) || lidx == levels.Length - 1)
                {
                    restOfPath.AppendFormat("/{0}", levels[lidx]);
                }
            }
            if (restOfPath.Length > 0)
            {
                this.startUrl = restOfPath.ToString();
            }
            // restOfPath: (2) /default.aspx
            // restOfPath: (3) /R&D/SimpleViewState/default.aspx
        }
        
        private static bool IsExcludedParamName(List<string> excludedParamNames, string param)
        {
            if (param != null)
            {
                // Both sides are lower-cased for a case-insensitive match; a null name matches
                // only a null entry.
                param = param.ToLowerInvariant();
            }
            foreach (string s in excludedParamNames)
            {
                string sLower = s == null ? null : s.ToLowerInvariant();
                if (sLower == param)
                {
                    return true;    
                }
            }
            return false;
        }

        private string GetUserQueryString(List<string> excludedParamNames)
        {
            StringBuilder strVal = new StringBuilder();
            foreach (string key in this.Request.QueryString.Keys)
            {
                if (!IsExcludedParamName(excludedParamNames, key))
                {
                    strVal.Append(strVal.Length == 0 ? '?' : '&');
                    // Query items with no name come back with a null key and are emitted without
                    // "name=".
                    if (key != null)
                    {
                        strVal.AppendFormat("{0}=", HttpUtility.UrlEncode(key));
                    }
                    // Repeated keys come back as one comma-joined value, which is encoded and
                    // forwarded as a single value.
                    strVal.Append(HttpUtility.UrlEncode(this.Request.QueryString[key]));
                }
            }
            return strVal.ToString();
        }


        /// <summary>
        /// Page initialization, triggered by the ASP.Net <see cref="Page.Load"/> event.
        /// </summary>
        /// <param name="sender">The <see cref="object"/> that triggered the <see cref="Page.Load"/> event.</param>
        /// <param name="e">The <see cref="EventArgs"/> object passed to this method.</param>
        private void Page_Load(object sender, EventArgs e)
        {
            // Path info takes priority; parameters are read only when it yields no ID.
            this.InitFromPathInfo();

            if (!this.appID.HasValue)
            {
                this.InitFromParams();
            }

            if (!this.appID.HasValue)
            {
                this.messageLabel.Text = Resources.AppIDNotFound;
                return;
            }

            // Ports given in the request replace the defaults entirely rather than being merged
            // with them.
            if (this.redirPorts.Count == 0)
            {
                this.redirPorts.AddRange(this.GetDefaultGoodPorts());
            }

            string url = this.GetApplicationUrl();
            if (!string.IsNullOrEmpty(url))
            {
                // Without a URL nothing is redirected, and messageLabel already holds the reason.
                this.Response.Redirect(url);
            }
        }

        #endregion Methods 

    }
}
