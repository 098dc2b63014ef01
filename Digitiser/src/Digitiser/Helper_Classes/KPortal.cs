using System.Configuration;
using System.IO;
using Newtonsoft.Json.Linq;

namespace Digitiser.Helper_Classes
{
    /// <summary>
    /// The company's K-Portal settings: the JSON object in KPortalDataPath\&lt;company&gt;\k-config.txt.
    /// </summary>
    public static class KPortal
    {
        /// <summary>The setting's text, or null when the file or the key is absent.</summary>
        public static string GetConfigSetting(string company, string key)
        {
            string file = ConfigurationManager.AppSettings["KPortalDataPath"] + "\\" + company + "\\k-config.txt";
            if (!File.Exists(file))
            {
                return null;
            }
            return JObject.Parse(File.ReadAllText(file))[key]?.ToString();
        }
    }
}
