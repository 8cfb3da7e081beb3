// Stand-in for the web server's host process (see Program.cs): one application and its HTTP listener.
using System;
using System.Net;
using System.Text;
using UWS.Configuration;

namespace UWS.Host
{
    /// <summary>
    /// Holds one endpoint and, while started, one HttpListener on all its addresses. Each accepted
    /// request re-arms the listener before the reply, which is the application name; once the
    /// listener is closed, the callbacks end.
    /// </summary>
    internal class HostedApplication
    {
        private HttpListener listener;

        public HostedApplication(ListenEndpoint endpoint)
        {
            Endpoint = endpoint;
        }

        public ListenEndpoint Endpoint { get; private set; }

        public bool Suspended { get; set; }

        /// <summary>
        /// Listens on the application's addresses, unless already listening; throws when it cannot.
        /// </summary>
        public void Start()
        {
            if (listener != null || Endpoint.Addresses.Length == 0)
                return;
            HttpListener newListener = new HttpListener();
            foreach (string address in Endpoint.Addresses)
                newListener.Prefixes.Add(address);
            newListener.Start();
            listener = newListener;
            listener.BeginGetContext(Answer, listener);
        }

        public void Stop()
        {
            if (listener == null)
                return;
            listener.Close();
            listener = null;
        }

        private void Answer(IAsyncResult result)
        {
            HttpListener current = (HttpListener)result.AsyncState;
            HttpListenerContext context;
            try
            {
                context = current.EndGetContext(result);
                current.BeginGetContext(Answer, current);
            }
            catch
            {
                return; // The listener was stopped.
            }
            byte[] body = Encoding.UTF8.GetBytes(Endpoint.ApplicationName);
            context.Response.ContentType = "text/plain; charset=utf-8";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }
}
