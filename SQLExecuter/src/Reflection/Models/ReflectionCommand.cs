/*
 * A queued command: the name of the type to run and its JSON parameter objects.
 */
using Newtonsoft.Json.Linq;

namespace Reflection.Models
{
    public class ReflectionCommand
    {
        public string Command
        {
            get
            {
                // Adds the namespace prefix when it is absent, so ExecuteSQL reads back as
                // Reflection.Commands.ExecuteSQL.
                return commandName.StartsWith("Reflection.Commands.") ? commandName : "Reflection.Commands." + commandName;
            }
            set { commandName = value; }
        }
        public JArray Parameters { get; set; }
        private string commandName = "";
    }
 }
