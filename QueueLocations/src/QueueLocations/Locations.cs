/*
 * Reads folder and queue paths from the application's appSettings and exposes each as a static
 * read-only string that always ends with a backslash. Every value passes through AppendBackSlash,
 * so callers can append a file name directly without checking for a separator. The values are read
 * once, when the runtime initialises the Locations type, so changes to the configuration file
 * after that point are not seen.
 */
using System.Configuration;

namespace QueueLocations
{
    /// <summary>
    /// All fields share one static initialisation, so an exception while reading any single key
    /// makes the whole type unusable, because the runtime rethrows it as
    /// TypeInitializationException.
    /// </summary>
    public class Locations
    {
        /// <summary>
        /// A missing key makes AppSettings return null, and AppendBackSlash then throws
        /// NullReferenceException when it calls EndsWith on that null.
        /// </summary>
        public static readonly string DaldaRixFolder = ConfigurationManager.AppSettings["DaldaRixFolder"].AppendBackSlash();
        public static readonly string Digitiser = ConfigurationManager.AppSettings["Digitiser"].AppendBackSlash();
        public static readonly string DigitiserQueue = ConfigurationManager.AppSettings["DigitiserQueue"].AppendBackSlash();
        public static readonly string HighPriorityQueue = ConfigurationManager.AppSettings["HighPriorityQueue"].AppendBackSlash();
        public static readonly string BackLogQueue = ConfigurationManager.AppSettings["BackLogQueue"].AppendBackSlash();
        public static readonly string BackLogQueue1 = ConfigurationManager.AppSettings["BackLogQueue1"].AppendBackSlash();
        public static readonly string BackLogQueue2 = ConfigurationManager.AppSettings["BackLogQueue2"].AppendBackSlash();
        public static readonly string LoneWorkerTaskQueue = ConfigurationManager.AppSettings["LoneWorkerTaskQueue"].AppendBackSlash();
        public static readonly string ReportGeneratorQueue = ConfigurationManager.AppSettings["ReportGeneratorQueue"].AppendBackSlash();
        public static readonly string AttachmentsFolder = ConfigurationManager.AppSettings["AttachmentsFolder"].AppendBackSlash();
        public static readonly string ProcessedFolder = ConfigurationManager.AppSettings["ProcessedFolder"].AppendBackSlash();
        public static readonly string JFLQueue = ConfigurationManager.AppSettings["JFLQueue"].AppendBackSlash();
        public static readonly string DataChangesQueue = ConfigurationManager.AppSettings["DataChangesQueue"].AppendBackSlash();
        public static readonly string PortalFolder = ConfigurationManager.AppSettings["PortalFolder"].AppendBackSlash();
        public static readonly string MessageQueue = ConfigurationManager.AppSettings["MessageQueue"].AppendBackSlash();
        public static readonly string EmailQueue = ConfigurationManager.AppSettings["EmailQueue"].AppendBackSlash();
        public static readonly string EmailFailed = ConfigurationManager.AppSettings["EmailFailed"].AppendBackSlash();
        /// <summary>
        /// Only the trailing separator is normalised, so a value ending in a forward slash, such as
        /// "D:/KMatic/", still gets a backslash appended.
        /// </summary>
        public static readonly string KMaticFolder = ConfigurationManager.AppSettings["KMaticFolder"].AppendBackSlash();
    }
}
