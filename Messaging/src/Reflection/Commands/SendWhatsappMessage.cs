/*
 * Command handler looked up by name from the message queue; sends the Message parameter to the
 * Recipient parameter as one WhatsApp message.
 */
using System.Collections.Generic;

namespace Reflection.Commands
{
    public class SendWhatsappMessage
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            var Recipient = parameters["Recipient"];
            var message = parameters["Message"];

            Messaging.Models.TwilioWhatsappHandler wa = new Messaging.Models.TwilioWhatsappHandler();

            return wa.SendMessage(Recipient, message);
        }
    }
}
