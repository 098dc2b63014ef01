using System.Linq;
using Twilio;
using Twilio.Rest.Api.V2010.Account;
using Twilio.Types;

namespace Messaging.Models
{
    public class TwilioWhatsappHandler
    {
        // Find your Account Sid and Token at: https://twilio.com/console
        const string accountSid = "YOUR_TWILIO_ACCOUNT_SID";
        const string authToken = "YOUR_TWILIO_AUTH_TOKEN";

        public bool SendMessage(string recipient, string message)
        {
            TwilioClient.Init(accountSid, authToken);
            var messageResource = Twilio.Rest.Api.V2010.Account.MessageResource.Create(
                to: new PhoneNumber("whatsapp:" + recipient),
                from: new PhoneNumber("WhatsApp:+15555550100"),
                body: message,
                mediaUrl: null

            );
            return true;
        }
    }
}
