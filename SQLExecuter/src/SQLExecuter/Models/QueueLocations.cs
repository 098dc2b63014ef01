/*
 * Reads the two queue folder paths from application settings once and appends a backslash when it
 * is missing, so callers can join file names directly, e.g. D:\q becomes D:\q\.
 */
using System.Configuration;

namespace SQLExecuter.Models
{
    public class QueueLocations
    
    {
        public static readonly string Digitiser = ConfigurationManager.AppSettings["Digitiser"].EndsWith(@"\") ? ConfigurationManager.AppSettings["Digitiser"]:(ConfigurationManager.AppSettings["Digitiser"]+ @"\");
        public static readonly string SQLExecuterQueue = ConfigurationManager.AppSettings["SQLExecuterQueue"].EndsWith(@"\") ? ConfigurationManager.AppSettings["SQLExecuterQueue"] : (ConfigurationManager.AppSettings["SQLExecuterQueue"] + @"\");
    }
}
