using System;
using System.Configuration;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Messaging.Models
{
    /// <summary>
    /// Sends the Twilio client's calls to the address the TwilioApiUrl setting gives, keeping their path.
    /// </summary>
    public class TwilioAddressHandler : DelegatingHandler
    {
        private static readonly Uri address = new Uri(ConfigurationManager.AppSettings["TwilioApiUrl"]);

        public TwilioAddressHandler() : base(new HttpClientHandler()) { }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            request.RequestUri = new Uri(address, request.RequestUri.PathAndQuery);
            return base.SendAsync(request, cancellationToken);
        }
    }
}
