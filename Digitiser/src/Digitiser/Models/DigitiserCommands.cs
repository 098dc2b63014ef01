/*
 * Describes a command to run: Command prefixes the stored name with Digitiser.Commands, so
 * "Template" reads back as "Digitiser.Commands.Template", and Parameters carries its JSON
 * arguments.
 */
using System;
using Reflection.Commands;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


using System.Web;

using Postgres;
using Carto;

namespace Digitiser.Models
{
    public class DigitiserCommands
    {
        private String _command = "";

        public String Command
        {
            get {  return "Digitiser.Commands." + _command; }
            set { _command = value; }
        }
        public JArray Parameters { get; set; }
    }
}
