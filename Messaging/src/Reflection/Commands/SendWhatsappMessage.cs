using System.Collections.Generic;

namespace Reflection.Commands
{
    public class SendWhatsappMessage
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            string Company;
            parameters.TryGetValue("Company", out Company);
            var Recipient = parameters["Recipient"];
            var message = parameters["Message"];

            Messaging.Models.TwilioWhatsappHandler wa = new Messaging.Models.TwilioWhatsappHandler();

            bool outcome = wa.SendMessage(Recipient, message);
            return outcome;
        }
    }
}
