/*
 * A log4net layout that renders each event as one XML log element and frames the file with an XML
 * declaration, a stylesheet reference and a logs root. Header opens the root with a start-time
 * element and Footer closes it with a stop-time element, each built at the moment log4net reads
 * it. ErrorLogger.XmlFileAppender is what uses this layout.
 */
using log4net.Layout;
using log4net.Core;
using System;
using System.IO;
using System.Security;
using System.Text;

namespace Tasks.Base
{
    public class XslLayout : LayoutSkeleton
    {
        public override void ActivateOptions()
        {
        }
        public override void Format(TextWriter writer, LoggingEvent loggingEvent)
        {
            // A null event is rejected before anything is written, so no partial element appears
            // in the file.
            if (loggingEvent == null)
            {
                throw new ArgumentNullException("loggingEvent");
            }
            writer.Write("<log>");
            writer.Write("<datetime>" + loggingEvent.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss") + "</datetime>");
            writer.Write("<level>" + loggingEvent.Level.DisplayName + "</level>");
            // This element carries the event's location information (the caller's type, method,
            // file and line), not a thread name.
            writer.Write("<thread>" + SecurityElement.Escape(loggingEvent.LocationInformation.FullInfo) + "</thread>");
            // With an exception, the class element holds the exception's escaped text; otherwise
            // it holds the logger name.
            if(loggingEvent.ExceptionObject!=null)
                writer.Write("<class>" + SecurityElement.Escape(loggingEvent.ExceptionObject.ToString()) + "</class>");
            else
                writer.Write("<class>" + loggingEvent.LoggerName + "</class>");
            writer.Write("<message>");
            // Text is escaped (<, >, &, quotes), so a message or stack trace keeps the file
            // well-formed.
            writer.Write(SecurityElement.Escape(loggingEvent.RenderedMessage));
            writer.Write("</message>");
            writer.Write("</log>");
            writer.WriteLine();
        }
        public override string Header
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                sb.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sb.Append("<?xml-stylesheet href=\"C:/DataTransfer/~new/Style/log.xsl\" type=\"text/xsl\"?>");
                sb.Append("<logs>");
                // Built from DateTime.Now in the current culture's default format each time the
                // header is read.
                sb.Append("<header>Started logging at " + DateTime.Now.ToString() + "</header>");
                return sb.ToString();
            }
            set
            {
                base.Header = value;
            }
        }

        public override string Footer
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                sb.Append("<footer>Stopped logging at " + DateTime.Now.ToString() + "</footer>");
                sb.Append("</logs>");
                return sb.ToString();
            }
            set
            {
                base.Footer = value;
            }
        }
    }
}
