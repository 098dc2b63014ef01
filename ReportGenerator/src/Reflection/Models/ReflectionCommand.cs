/*
 * Describes a queued command as a class name plus JSON parameters; reading Command prefixes
 * "ReportGenerator.Commands." unless already present, so "EmailReport" becomes
 * "ReportGenerator.Commands.EmailReport".
 */
using System;
using Newtonsoft.Json.Linq;

namespace Reflection.Models
{
    public class ReflectionCommand
    {
        public string Command
        {
            get
            {
                if(commandName.StartsWith("ReportGenerator.Commands."))
                    return commandName;
                else
                    return "ReportGenerator.Commands." + commandName;
            }
            set
            {
                commandName = value;
            }
        }
        
        private string commandName = "";
        public JArray Parameters { get; set; }
    }
}
