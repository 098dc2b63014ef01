using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Reflection.Models;

namespace Digitiser.Helper_Classes
{
    public static class Triggers
    {
        /// <summary>
        /// A record of a form class named in the company's SHIFTENDTRIGGER setting (comma separated)
        /// ends a shift: an AssignDayShifts command for the company is queued in the digitiser queue.
        /// </summary>
        public static void CheckShiftEndTrigger(Dictionary<string, object> data)
        {
            string company = data["company"].ToString();
            string shiftEndTrigger = KPortal.GetConfigSetting(company, "SHIFTENDTRIGGER");
            if (shiftEndTrigger == null || !shiftEndTrigger.Split(',').Contains(data["featclass"].ToString()))
            {
                return;
            }

            var command = new ReflectionCommand { Command = "AssignDayShifts", Parameters = new JArray(new JObject(new JProperty("Company", company))) };
            string path = QueueLocations.Locations.DigitiserQueue + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + Guid.NewGuid().ToString().Substring(1, 6) + ".djc";
            File.WriteAllText(path, JsonConvert.SerializeObject(command));
        }
    }
}
