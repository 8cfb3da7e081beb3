/*
 * Runs the locator's redirect pages and the explorer's SOAP service as separate processes and
 * checks them over HTTP. xUnit builds one Servers for the test class before its first test and
 * disposes it after the last. The constructor writes a products file, starts both servers with it,
 * and blocks until each answers a probe URL. Dispose stops the servers and deletes the file.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Xunit;

namespace UWSAppLocator.Tests
{
    /// <summary>
    /// Starts UWSAppLocator and CassiniExplorer with the part's start script (sample metabase, msi stand-in
    /// reporting a version of its own) and stops them afterwards.
    /// </summary>
    public sealed class Servers : IDisposable
    {
        public const int LocatorPort = 8086, ExplorerPort = 8087;
        /// <summary>
        /// Written into the products file; Default_ShowsTheInstalledVersion expects exactly this
        /// text on the page.
        /// </summary>
        public const string InstalledVersion = "3.1.4.15";
        private readonly Process locator, explorer;
        /// <summary>
        /// GetTempFileName creates the empty file at once; Dispose deletes it.
        /// </summary>
        private readonly string productsFile = Path.GetTempFileName();

        public Servers()
        {
            // The section name is the product code MsiHelper reports, and VersionString is the
            // property GetProductVersion asks for.
            File.WriteAllText(this.productsFile, "[{B1C5C3E4-36F4-4C4E-9F0B-5D2A8E7C1A60}]\nVersionString=" + InstalledVersion + "\n");
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test binaries until a directory holds start.sh. TrimEnd makes
            // GetDirectoryName drop a whole segment rather than only a trailing slash. With no
            // start.sh anywhere, dir becomes null at the root and Path.Combine throws.
            while (!File.Exists(Path.Combine(dir, "start.sh")))
            {
                dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            }
            // Start blocks until its server answers, so the explorer starts only once the locator
            // is up.
            this.locator = this.Start(dir, "UWSAppLocator", LocatorPort, "/Default.aspx");
            this.explorer = this.Start(dir, "CassiniExplorer", ExplorerPort, "/CassiniConfigurationService.asmx?wsdl");
        }

        private Process Start(string dir, string app, int port, string probe)
        {
            ProcessStartInfo psi = new ProcessStartInfo("bash", string.Format("start.sh {0} {1}", app, port));
            psi.WorkingDirectory = dir;
            psi.UseShellExecute = false;
            // Each server process inherits the path of the products file.
            psi.EnvironmentVariables["MSI_PRODUCTS_FILE"] = this.productsFile;
            Process p = Process.Start(psi);
            // Retries every 500 ms while the process is alive, for up to 121 attempts. Once i
            // reaches 120 or the process exits, the filter is false and the WebException escapes,
            // failing the fixture.
            for (int i = 0; ; i++)
            {
                try
                {
                    // Close returns the probe's connection; only the absence of an exception
                    // matters.
                    Get(port, probe).Close();
                    return p;
                }
                catch (WebException) when (i < 120 && !p.HasExited)
                {
                    Thread.Sleep(500);
                }
            }
        }

        public static HttpWebResponse Get(int port, string pathAndQuery)
        {
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + port + pathAndQuery);
            // Keeps the 302 response, so tests can read its Location header instead of following
            // it.
            req.AllowAutoRedirect = false;
            req.Timeout = 120000;
            return (HttpWebResponse)req.GetResponse();
        }

        public void Dispose()
        {
            foreach (Process p in new[] { this.locator, this.explorer })
            {
                // kill with no signal option sends SIGTERM; the process then gets up to 10 seconds
                // to exit.
                Process.Start("kill", p.Id.ToString()).WaitForExit();
                p.WaitForExit(10000);
            }
            File.Delete(this.productsFile);
        }
    }

    public class ServedAppsTests : IClassFixture<Servers>
    {
        private const string MultiApp = "1a5bf18d-983a-42ad-8e4a-2d217d70b8a3";      // two endpoints, no default
        private const string DefaultApp = "e570f62d-8af3-4d47-b022-a8cd919ce13b";    // default redirection URL
        private const string NoEndpointApp = "7d0c6b1e-2f4a-4c8e-9b3d-5e6f7a8b9c0d";
        /// <summary>
        /// An ID no application in the metabase has.
        /// </summary>
        private const string UnknownApp = "11111111-2222-3333-4444-555555555555";
        /// <summary>
        /// The service's XML namespace; element names and the SOAPAction header are built from it.
        /// </summary>
        private static readonly XNamespace Ns = "http://ObnoRel.com/CassiniConfiguration/";

        /// <summary>
        /// Disposes the response once its body is read.
        /// </summary>
        private static string Body(HttpWebResponse resp)
        {
            using (resp)
            using (StreamReader r = new StreamReader(resp.GetResponseStream()))
            {
                return r.ReadToEnd();
            }
        }

        /// <summary>
        /// Shows the path form "&lt;id&gt;,&lt;port&gt;/&lt;start url&gt;" and the query form with
        /// appid and redirports; other query parameters such as lang=en are carried over. The third
        /// case asks for port 8088 yet expects 8089, because that application's default redirection
        /// URL takes precedence over port preferences.
        /// </summary>
        [Theory]
        [InlineData("/GoToApplication.aspx/" + MultiApp + ",8080/default.aspx", "http://127.0.0.1:8080/multi/default.aspx")]
        [InlineData("/GoToApplication.aspx?appid=" + MultiApp + "&redirports=8090&lang=en", "http://127.0.0.1:8090/multi/?lang=en")]
        [InlineData("/GoToApplication.aspx/{" + DefaultApp + "},8088/a/b.aspx", "http://127.0.0.1:8089/withdefault/a/b.aspx")]
        public void GoToApplication_RedirectsToTheRegisteredEndpoint(string request, string expectedLocation)
        {
            using (HttpWebResponse resp = Servers.Get(Servers.LocatorPort, request))
            {
                Assert.Equal(HttpStatusCode.Found, resp.StatusCode);
                Assert.Equal(expectedLocation, resp.Headers["Location"]);
            }
        }

        /// <summary>
        /// The failure cases are: no application ID, an ID the page rejects as invalid, an unknown
        /// ID, an application without listen addresses, and port 9999, which no endpoint has. In
        /// the last case the page is expected to list both endpoint URLs as links.
        /// </summary>
        [Theory]
        [InlineData("/GoToApplication.aspx", "does not know which application to start.")]
        [InlineData("/GoToApplication.aspx/00000000-0000-0000-0000-000000000000/", "has an invalid AppID = 00000000-0000-0000-0000-000000000000.")]
        [InlineData("/GoToApplication.aspx?appguid=" + UnknownApp, "AppID = " + UnknownApp + " is not registered within UWS")]
        [InlineData("/GoToApplication.aspx/" + NoEndpointApp, "application Sample App Without Endpoint, because it has no active endpoints.")]
        [InlineData("/GoToApplication.aspx/" + MultiApp + ",9999/", "Sample Multi Endpoint App has 2 active redirection URLs, but we cannot determine which one to use:<ul><li><a href='http://127.0.0.1:8080/multi/'>http://127.0.0.1:8080/multi/</a></li>\r\n<li><a href='http://127.0.0.1:8090/multi/'>")]
        public void GoToApplication_ShowsWhyItCannotRedirect(string request, string expectedMessage)
        {
            // GetResponse throws on error statuses, so these explanation pages must come back with
            // a success status.
            string html = Body(Servers.Get(Servers.LocatorPort, request));
            Assert.Contains(expectedMessage, html);
        }

        [Fact]
        public void Default_ShowsTheInstalledVersion()
        {
            string html = Body(Servers.Get(Servers.LocatorPort, "/Default.aspx"));
            // The span ID is the label's client ID inside the content placeholder.
            Assert.Contains("<span id=\"ctl00_ContentPlaceHolder1_versionLabel\">" + Servers.InstalledVersion + "</span>", html);
        }

        private static XElement CallService(string method, string appID)
        {
            // Hand-built SOAP 1.1 request whose one parameter is the application ID, inserted as
            // element text.
            string envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                + "<" + method + " xmlns=\"" + Ns + "\"><applicationID>" + appID + "</applicationID></" + method + "></soap:Body></soap:Envelope>";
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + Servers.ExplorerPort + "/CassiniConfigurationService.asmx");
            req.Method = "POST";
            req.ContentType = "text/xml; charset=utf-8";
            // SOAP 1.1 needs the action quoted: the namespace directly followed by the method
            // name.
            req.Headers["SOAPAction"] = "\"" + Ns + method + "\"";
            req.Timeout = 120000;
            byte[] data = Encoding.UTF8.GetBytes(envelope);
            using (Stream s = req.GetRequestStream())
            {
                s.Write(data, 0, data.Length);
            }
            // Single throws unless the body holds exactly one <method>Response element.
            XElement result = XDocument.Parse(Body((HttpWebResponse)req.GetResponse())).Descendants(Ns + method + "Response").Single();
            // Null when the response has no Result element; Text passes that on as null, as the
            // unknown-application cases expect.
            return result.Element(Ns + method + "Result");
        }

        private static string Text(XElement result)
        {
            // Joins the values of leaf elements with spaces. A string result gives its own value,
            // and an array gives its items, such as "8088 8089". An empty array element has no
            // children, so it is its own leaf and gives "".
            return result == null ? null : string.Join(" ", result.DescendantsAndSelf().Where(e => !e.HasElements).Select(e => e.Value));
        }

        [Theory]
        [InlineData("GetApplicationUrl", MultiApp, "http://127.0.0.1:8080/multi/")]
        [InlineData("GetApplicationUrl", DefaultApp, "http://127.0.0.1:8089/withdefault/")]
        [InlineData("GetApplicationUrl", UnknownApp, null)]
        [InlineData("GetApplicationPort", MultiApp, "8080")]
        [InlineData("GetApplicationPort", UnknownApp, "-1")]
        [InlineData("GetApplicationUrls", MultiApp, "http://127.0.0.1:8080/multi/ http://127.0.0.1:8090/multi/")]
        [InlineData("GetApplicationUrls", UnknownApp, null)]
        [InlineData("GetApplicationPorts", DefaultApp, "8088 8089")]
        [InlineData("GetApplicationPorts", UnknownApp, "")]
        public void ConfigurationService_AnswersOverHttp(string method, string appID, string expected)
        {
            Assert.Equal(expected, Text(CallService(method, appID)));
        }
    }
}
