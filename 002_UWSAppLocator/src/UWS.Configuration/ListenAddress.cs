using System;

namespace UWS.Configuration
{
    /// <summary>
    /// One endpoint a web application listens on, such as "http://*:8080/app/".
    /// </summary>
    public class ListenAddress
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ListenAddress"/> class.
        /// </summary>
        /// <param name="rawAddress">The address as registered; "*" stands for any host name.</param>
        public ListenAddress(string rawAddress)
        {
            this.RawAddress = rawAddress;
        }

        /// <summary>
        /// Gets the address as registered, such as "http://*:8080/app/".
        /// </summary>
        public string RawAddress { get; private set; }

        /// <summary>
        /// Gets the port of the address, or the scheme's default port where none is written.
        /// </summary>
        public int Port
        {
            get { return this.ToUri("localhost").Port; }
        }

        /// <summary>
        /// Returns the address with its wildcard host replaced by the given host.
        /// </summary>
        /// <param name="host">The host name to put in place of "*" or "+".</param>
        /// <returns>The address as an absolute <see cref="Uri"/>.</returns>
        public Uri ToUri(string host)
        {
            UriBuilder builder = new UriBuilder(this.RawAddress.Replace("://*", "://localhost").Replace("://+", "://localhost"));
            builder.Host = host;
            return builder.Uri;
        }
    }
}
