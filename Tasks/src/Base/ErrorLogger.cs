/*
 * Builds a log4net logger in a repository of its own, attaches appenders to it in code, and
 * exposes it through the ILog interface. The constructor creates the repository and the logger
 * from the given name. It then adds a database appender when the TasksDatabase connection string
 * exists, and it always adds a text file appender that rolls by date. An XML file appender is
 * available as a separate method. Each appender method sets the repository's root level to All and
 * marks the repository configured before attaching its appender directly to the wrapped logger,
 * and every logging member forwards to that logger.
 */
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;
using log4net.Repository;
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace Tasks.Base
{
    public class ErrorLogger : ILog
    {
        /// <summary>
        /// The wrapped logger that every forwarding member uses and that every appender method
        /// attaches to; it is set once, in the constructor.
        /// </summary>
        private ILog _textfileLog;
        private string logName;

        public ErrorLogger(string repository, string name, FileInfo logFilePath, string conversionPattern)
        {
            // Must be set before the appender methods run, because the database and XML appenders
            // take their names from it.
            logName = name;
            // A separate repository for each name keeps these appenders and levels apart from the
            // loggers of other repositories in the process.
            var repo = LogManager.CreateRepository(name);
            // Logger and repository share the same name, and the logger is taken from the
            // repository just created, so the appenders below land in that repository.
            _textfileLog = LogManager.GetLogger(name, name);

            // With no TasksDatabase connection string this adds nothing, and only the file
            // appender below is attached.
            AdoNetAppender(repo);
            FileAppender(logFilePath, repo, conversionPattern);
        }

        /// <summary>
        /// Attaches an appending FileAppender that writes each entry to logFilePath as an XML
        /// element through XslLayout, which also supplies the document's opening and closing text
        /// as its header and footer.
        /// </summary>
        public void XmlFileAppender(FileInfo logFilePath, ILoggerRepository thisLoggerRepository)
        {
            // The cast expects the log4net Hierarchy that LogManager.CreateRepository gives by
            // default; another repository type would throw InvalidCastException here.
            var hierarchy = (log4net.Repository.Hierarchy.Hierarchy)thisLoggerRepository;
            // Level All at the root lets every event through, so filtering is left to the
            // appenders, and the logger inherits this level.
            hierarchy.Root.Level = log4net.Core.Level.All;
            hierarchy.Configured = true;

            FileAppender appender = new FileAppender();
            appender.Name = logName;
            appender.File = logFilePath.FullName;
            appender.AppendToFile = true;

            PatternLayout patternLayout = new PatternLayout();
            patternLayout.ConversionPattern = "%date{{yyyy-MM-dd-HH_mm_ss.fff}} [%thread] %-5level %logger - %message%newline";
            patternLayout.ActivateOptions();
            // XslLayout has nothing to set up, so it is assigned without an ActivateOptions call
            // of its own.
            appender.Layout = new XslLayout();
            appender.ActivateOptions();

            ((log4net.Repository.Hierarchy.Logger)_textfileLog.Logger).AddAppender(appender);
        }

        /// <summary>
        /// Attaches a RollingFileAppender that starts a new file each day and formats entries with
        /// the caller's conversion pattern.
        /// </summary>
        public void FileAppender(FileInfo logFilePath, ILoggerRepository thisLoggerRepository, string conversionPattern)
        {
            string fileExtension = logFilePath.Extension;
            var sb = new StringBuilder();
            // Each extension character gets a backslash so that the date format treats it as a
            // literal, not as a format letter: .log becomes \.\l\o\g. An empty extension adds
            // nothing and leaves only the date.
            foreach (var extChar in fileExtension)
            {
                sb.Append(@"\" + extChar);
            }
            var hierarchy = (log4net.Repository.Hierarchy.Hierarchy)thisLoggerRepository;
            hierarchy.Root.Level = log4net.Core.Level.All;
            hierarchy.Configured = true;
            RollingFileAppender rollingFileAppender = new RollingFileAppender();
            // MinimalLock takes the file lock only for each write, so the file is not held open
            // between entries.
            rollingFileAppender.LockingModel = new FileAppender.MinimalLock();
            rollingFileAppender.Name = Path.Combine(logFilePath.DirectoryName, logFilePath.Name);
            rollingFileAppender.File = logFilePath.FullName;
            // Date mode rolls whenever the formatted DatePattern changes, and a pattern ending in
            // days rolls once a day.
            rollingFileAppender.RollingStyle = RollingFileAppender.RollingMode.Date;
            // For app.log the pattern is yyyy-MM-dd\.\l\o\g, so a finished day's file is named
            // app.log followed by that day's date and .log.
            rollingFileAppender.DatePattern = string.Format("yyyy-MM-dd{0}", sb.ToString());
            rollingFileAppender.AppendToFile = true;

            PatternLayout patternLayout = new PatternLayout();
            patternLayout.ConversionPattern = conversionPattern;
            // The pattern is parsed only when the layout is activated, so this must come after the
            // pattern is set.
            patternLayout.ActivateOptions();
            rollingFileAppender.Layout = patternLayout;
            // Applies all the settings above and opens the file; it must follow them and come
            // before the appender is attached.
            rollingFileAppender.ActivateOptions();

            ((log4net.Repository.Hierarchy.Logger)_textfileLog.Logger).AddAppender(rollingFileAppender);
        }

        /// <summary>
        /// Adds an appender writing each entry to the table Log of the TasksDatabase connection
        /// string; without that connection string nothing is added.
        /// </summary>
        public void AdoNetAppender(ILoggerRepository thisLoggerRepository)
        {
            // The indexer returns null for a missing name instead of throwing, which is what the
            // check below relies on.
            var connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["TasksDatabase"];
            if (connectionString == null)
            {
                return;
            }
            var hierarchy = (log4net.Repository.Hierarchy.Hierarchy)thisLoggerRepository;
            hierarchy.Root.Level = log4net.Core.Level.All;
            // The root level and Configured flag are set here as well as in the file method, so
            // either method works on its own.
            hierarchy.Configured = true;
            AdoNetAppender adoNetAppender = new AdoNetAppender();
            adoNetAppender.Name = logName + "AdoNetAppender";
            // One entry per write, so entries reach the table as they are logged.
            adoNetAppender.BufferSize = 1;
            // The assembly-qualified type name lets log4net create the SqlConnection by
            // reflection.
            adoNetAppender.ConnectionType = typeof(System.Data.SqlClient.SqlConnection).AssemblyQualifiedName;
            adoNetAppender.ConnectionString = connectionString.ConnectionString;
            // Each @ name must match one of the parameters added below; their layouts supply the
            // values for each entry.
            adoNetAppender.CommandText = "INSERT INTO [dbo].[Log] ([Date],[Thread],[Level],[Logger],[Message],[Exception]) VALUES (@log_date, @thread, @log_level, @logger, @message, @exception)";
            // The Date column receives the event time in UTC, not in local time.
            AddDateTimeParameterToAppender(adoNetAppender, "@log_date");
            AddStringParameterToAppender(adoNetAppender, "@thread", 255, "%thread");
            AddStringParameterToAppender(adoNetAppender, "@log_level", 50, "%level");
            AddStringParameterToAppender(adoNetAppender, "@logger", 255, "%logger");
            // The sizes set here are the declared lengths of each command parameter: 255 for
            // thread and logger, 50 for level, 4000 for the message.
            AddStringParameterToAppender(adoNetAppender, "@message", 4000, "%message");
            // Filled from the event's exception text; an entry logged without an exception gives
            // an empty value.
            AddErrorParameterToAppender(adoNetAppender, "@exception", 2000);
            // Runs after every parameter has been added, so the command is prepared with all six
            // parameters.
            adoNetAppender.ActivateOptions();

            ((log4net.Repository.Hierarchy.Logger)_textfileLog.Logger).AddAppender(adoNetAppender);
        }
        /// <summary>
        /// Adds a string parameter whose value is the given pattern rendered for each event,
        /// declared with the given size.
        /// </summary>
        public static void AddStringParameterToAppender(AdoNetAppender appender, string paramName, int size, string conversionPattern)
        {
            AdoNetAppenderParameter param = new AdoNetAppenderParameter();
            param.ParameterName = paramName;
            param.DbType = DbType.String;
            param.Size = size;
            // An ADO.NET parameter takes a raw layout, so the text layout is wrapped in an
            // adapter.
            param.Layout = new log4net.Layout.Layout2RawLayoutAdapter(new log4net.Layout.PatternLayout(conversionPattern));
            appender.AddParameter(param);
        }

        /// <summary>
        /// Adds a DateTime parameter holding each event's timestamp in UTC; no size is needed for
        /// this type.
        /// </summary>
        public static void AddDateTimeParameterToAppender(AdoNetAppender appender, string paramName)
        {
            AdoNetAppenderParameter param = new AdoNetAppenderParameter();
            param.ParameterName = paramName;
            param.DbType = DbType.DateTime;
            param.Layout = new log4net.Layout.RawUtcTimeStampLayout();
            appender.AddParameter(param);
        }

        /// <summary>
        /// Works like the string helper, but the value comes from the event's exception and not
        /// from a pattern.
        /// </summary>
        public static void AddErrorParameterToAppender(AdoNetAppender appender, string paramName, int size)
        {
            AdoNetAppenderParameter param = new AdoNetAppenderParameter();
            param.ParameterName = paramName;
            param.DbType = DbType.String;
            param.Size = size;
            param.Layout = new log4net.Layout.Layout2RawLayoutAdapter(new log4net.Layout.ExceptionLayout());
            appender.AddParameter(param);
        }

        public void Error(object message, Exception exception)
        {
            _textfileLog.Error(message, exception);
        }

        public void Error(object message)
        {
            try
            {
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine("**Slack** Unable to post  SlackMessage " + ex.ToString());
            }

            _textfileLog.Error(message);
        }

        public void Fatal(object message, Exception exception)
        {
            try
            {
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine("**Slack** Unable to post  SlackMessage " + ex.ToString());
            }

            _textfileLog.Fatal(message, exception);
        }

        public void Fatal(object message)
        {
            try
            {
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine("**Slack** Unable to post  SlackMessage " + ex.ToString());
            }
            _textfileLog.Fatal(message);
        }

        public void Warn(object message, Exception exception)
        {
            try
            {
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine("**Slack** Unable to post  SlackMessage " + ex.ToString());
            }
            _textfileLog.Warn(message, exception);
        }

        public void Warn(object message)
        {
            try
            {
                
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine("**Slack** Unable to post  SlackMessage " + ex.ToString());
            }
            _textfileLog.Warn(message);
        }

        public void Debug(object message, Exception exception)
        {
            _textfileLog.Debug(message, exception);
        }

        public void Debug(object message)
        {
            _textfileLog.Debug(message);
        }
        
        /// <summary>
        /// The Format overloads pass their arguments on unchanged; log4net formats the string only
        /// when the level is enabled.
        /// </summary>
        public void DebugFormat(IFormatProvider provider, string format, params object[] args)
        {
            _textfileLog.DebugFormat(provider, format, args);
        }

        public void DebugFormat(string format, object arg0, object arg1, object arg2)
        {
            _textfileLog.DebugFormat(format, arg0, arg1, arg2);
        }

        public void DebugFormat(string format, object arg0, object arg1)
        {
            _textfileLog.DebugFormat(format, arg0, arg1);
        }

        public void DebugFormat(string format, object arg0)
        {
            _textfileLog.DebugFormat(format, arg0);
        }

        public void DebugFormat(string format, params object[] args)
        {
            _textfileLog.DebugFormat(format, args);
        }

        public void ErrorFormat(IFormatProvider provider, string format, params object[] args)
        {
            _textfileLog.ErrorFormat(provider, format, args);
        }

        public void ErrorFormat(string format, object arg0, object arg1, object arg2)
        {
            _textfileLog.ErrorFormat(format, arg0, arg1, arg2);
        }

        public void ErrorFormat(string format, object arg0, object arg1)
        {
            _textfileLog.ErrorFormat(format, arg0, arg1);
        }

        public void ErrorFormat(string format, object arg0)
        {
            _textfileLog.ErrorFormat(format, arg0);
        }

        public void ErrorFormat(string format, params object[] args)
        {
            _textfileLog.ErrorFormat(format, args);
        }

        public void FatalFormat(IFormatProvider provider, string format, params object[] args)
        {
            _textfileLog.FatalFormat(provider, format, args);
        }

        public void FatalFormat(string format, object arg0, object arg1, object arg2)
        {
            _textfileLog.FatalFormat(format, arg0, arg1, arg2);
        }

        public void FatalFormat(string format, object arg0, object arg1)
        {
            _textfileLog.FatalFormat(format, arg0, arg1);
        }

        public void FatalFormat(string format, object arg0)
        {
            _textfileLog.FatalFormat(format, arg0);
        }

        public void FatalFormat(string format, params object[] args)
        {
            _textfileLog.FatalFormat(format, args);
        }

        public void Info(object message, Exception exception)
        {
            _textfileLog.Info(message, exception);
        }

        /// <summary>
        /// Unlike the other members, this one also writes the message to the console after logging;
        /// a null message prints an empty line.
        /// </summary>
        public void Info(object message)
        {
            _textfileLog.Info(message);
            Console.WriteLine(message);
        }

        public void InfoFormat(IFormatProvider provider, string format, params object[] args)
        {
            _textfileLog.InfoFormat(provider, format, args);
        }

        public void InfoFormat(string format, object arg0, object arg1, object arg2)
        {
            _textfileLog.InfoFormat(format, arg0, arg1, arg2);
        }

        public void InfoFormat(string format, object arg0, object arg1)
        {
            _textfileLog.InfoFormat(format, arg0, arg1);
        }

        public void InfoFormat(string format, object arg0)
        {
            _textfileLog.InfoFormat(format, arg0);
        }
                
        public void InfoFormat(string format, params object[] args)
        {
            _textfileLog.InfoFormat(format, args);
        }

        /// <summary>
        /// The Is...Enabled properties report the wrapped logger's state, which inherits Level All
        /// from the root set by the appender methods.
        /// </summary>
        public bool IsDebugEnabled
        {
            get
            {
                return _textfileLog.IsDebugEnabled;
            }
        }

        public bool IsErrorEnabled
        {
            get
            {
                return _textfileLog.IsErrorEnabled;
            }
        }

        public bool IsFatalEnabled
        {
            get
            {
                return _textfileLog.IsFatalEnabled;
            }
        }

        public bool IsInfoEnabled
        {
            get
            {
                return _textfileLog.IsInfoEnabled;
            }
        }

        public bool IsWarnEnabled
        {
            get
            {
                return _textfileLog.IsWarnEnabled;
            }
        }

        public void WarnFormat(IFormatProvider provider, string format, params object[] args)
        {
            _textfileLog.WarnFormat(provider, format, args);
        }

        public void WarnFormat(string format, object arg0, object arg1, object arg2)
        {
            _textfileLog.WarnFormat(format, arg0, arg1, arg2);
        }

        public void WarnFormat(string format, object arg0, object arg1)
        {
            _textfileLog.WarnFormat(format, arg0, arg1);
        }

        public void WarnFormat(string format, object arg0)
        {
            _textfileLog.WarnFormat(format, arg0);
        }

        public void WarnFormat(string format, params object[] args)
        {
            _textfileLog.WarnFormat(format, args);
        }

        /// <summary>
        /// Exposes the underlying logger; the appender methods cast it to a Hierarchy Logger in
        /// order to attach appenders.
        /// </summary>
        public log4net.Core.ILogger Logger
        {
            get
            {
                return _textfileLog.Logger;
            }
        }
    }
}
