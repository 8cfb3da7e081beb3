using System;
using System.Collections.Generic;

namespace UWS.Configuration
{
    /// <summary>
    /// A web application registered in the metabase.
    /// </summary>
    public class WebAppConfigEntry
    {
        private readonly List<ListenAddress> listenAddresses = new List<ListenAddress>();

        /// <summary>
        /// Gets or sets the application name.
        /// </summary>
        public string ApplicationName { get; set; }

        /// <summary>
        /// Gets or sets the default redirection URL: absolute (its "*" host stands for the request's host)
        /// or relative to the requested server; null where none is set.
        /// </summary>
        public string DefaultRedirectionUrl { get; set; }

        /// <summary>
        /// Gets the addresses the application listens on.
        /// </summary>
        public List<ListenAddress> ListenAddresses
        {
            get { return this.listenAddresses; }
        }

        /// <summary>
        /// Returns one redirection URL per listen address: the address with its wildcard host replaced by
        /// <paramref name="host"/>, followed by the start URL and the query string.
        /// </summary>
        /// <param name="host">The host name of the request.</param>
        /// <param name="startUrl">The path to append to the application's address ("/default.aspx"), or null.</param>
        /// <param name="query">The query string to append ("?a=b"), or null.</param>
        /// <returns>The redirection URLs, empty when the application has no endpoint.</returns>
        public string[] GetAllExplorerRedirectionUrls(string host, string startUrl, string query)
        {
            List<string> urls = new List<string>();
            foreach (ListenAddress la in this.listenAddresses)
            {
                urls.Add(Combine(la.ToUri(host).AbsoluteUri, startUrl, query));
            }
            return urls.ToArray();
        }

        /// <summary>
        /// Returns the URL to send a client to by default: the default redirection URL where one is set,
        /// else the listen address whose port comes first in <paramref name="portPreferences"/>.
        /// </summary>
        /// <param name="host">The host name of the request.</param>
        /// <param name="port">The port of the request, against which a relative default URL is resolved.</param>
        /// <param name="startUrl">The path to append, or null.</param>
        /// <param name="query">The query string to append, or null.</param>
        /// <param name="portPreferences">The ports to look for, most wanted first.</param>
        /// <param name="anyEndpointIfNoPreferredPort">When no listen address has a preferred port: true gives the first
        /// listen address, false gives null, leaving the choice among the endpoints to the caller.</param>
        /// <returns>The redirection URL, or null.</returns>
        public string GetExplorerDefaultRedirectionUrl(string host, int port, string startUrl, string query, int[] portPreferences, bool anyEndpointIfNoPreferredPort)
        {
            if (!string.IsNullOrEmpty(this.DefaultRedirectionUrl))
            {
                string url = this.DefaultRedirectionUrl;
                if (Uri.IsWellFormedUriString(url, UriKind.Relative))
                {
                    url = new Uri(new UriBuilder(Uri.UriSchemeHttp, host, port).Uri, url).AbsoluteUri;
                }
                else
                {
                    url = new ListenAddress(url).ToUri(host).AbsoluteUri;
                }
                return Combine(url, startUrl, query);
            }

            if (this.listenAddresses.Count == 0)
            {
                return null;
            }

            if (portPreferences != null)
            {
                foreach (int preferred in portPreferences)
                {
                    foreach (ListenAddress la in this.listenAddresses)
                    {
                        if (la.Port == preferred)
                        {
                            return Combine(la.ToUri(host).AbsoluteUri, startUrl, query);
                        }
                    }
                }
            }

            if (anyEndpointIfNoPreferredPort)
            {
                return Combine(this.listenAddresses[0].ToUri(host).AbsoluteUri, startUrl, query);
            }
            return null;
        }

        private static string Combine(string baseUrl, string startUrl, string query)
        {
            string url = baseUrl;
            if (!string.IsNullOrEmpty(startUrl))
            {
                url = url.TrimEnd('/') + "/" + startUrl.TrimStart('/');
            }
            if (!string.IsNullOrEmpty(query))
            {
                url += query.StartsWith("?") ? query : "?" + query;
            }
            return url;
        }
    }
}
