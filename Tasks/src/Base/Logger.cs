using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;
using System.IO;

namespace Tasks.Base
{
    /// <summary>
    /// Provides logging services by giving access to a wrapped Log4Net ILog as well as helpers for creating file based Log4Net logs.
    /// </summary>
    public abstract class Logger
    {
        /// <summary>
        /// Set once in the constructor and never replaced.
        /// </summary>
        private ILog _iLog;
        private FileInfo _logFilePath;

        public ILog Log => _iLog;
        public FileInfo LogFilePath => _logFilePath;

        /// <summary>
        /// The name is used as repository name and logger name, so it must be unique in the
        /// process.
        /// </summary>
        public Logger(string name, FileInfo logFilePath, string conversionPattern = "%-5level %date{yyyy-MM-dd HH:mm:ss} - %message%newline")
        {
            _logFilePath = logFilePath;
            _iLog = new ErrorLogger(name, name, logFilePath, conversionPattern);
        }
    }
}
