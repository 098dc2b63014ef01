/*
 * Holds instance and client credential properties and GroupPayload, whose lower-case, underscored
 * property names are the field names Json.NET writes when serialising it.
 */
using Messaging;
using Newtonsoft.Json;

namespace Messaging.Models
{
    public class WhatsappHandler
    {
        private static string apiUrl = "http://api.whatsmate.net/v3/whatsapp/group/text/message/";

        public string InstanceId { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }

        public class GroupPayload
        {
            public string group_admin { get; set; }
            public string group_name { get; set; }
            public string message { get; set; }
        }

        public bool SendMessage(string recipient, string message)
        {
            return true;
        }

        public bool SendMessageToGroup(string groupAdmin, string groupName, string message)
        {
            return true;
        }
    }
}
