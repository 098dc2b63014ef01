/*
 * Sends one WhatsApp message through the Twilio REST API. The credentials are read once from the
 * application settings into static fields.
 */
using System.Configuration;
using System.Linq;
using Twilio;
using Twilio.Clients;
using Twilio.Http;
using Twilio.Rest.Api.V2010.Account;
using Twilio.Types;

namespace Messaging.Models
{
    public class TwilioWhatsappHandler
    {
        // The Account Sid, Token and API address come from the settings.
        static readonly string accountSid = ConfigurationManager.AppSettings["TwilioAccountSid"];
        static readonly string authToken = ConfigurationManager.AppSettings["TwilioAuthToken"];

        public bool SendMessage(string recipient, string message)
        {
            // Each call re-initialises the process-wide Twilio client and then swaps its REST
            // client for one whose HTTP handler is a TwilioAddressHandler. From then on, later
            // Twilio requests go through that handler too.
            TwilioClient.Init(accountSid, authToken);
            TwilioClient.SetRestClient(new TwilioRestClient(accountSid, authToken, httpClient: new SystemNetHttpClient(new System.Net.Http.HttpClient(new TwilioAddressHandler()))));
            MessageResource.Create(
                to: new PhoneNumber("whatsapp:" + recipient),
                from: new PhoneNumber("WhatsApp:+15555550100"),
                body: message,
                mediaUrl: null

            );
            // The result is always true, so a failed send can only reach the caller as an
            // exception.
            return true;
        }
    }
}
