/*
 * Static helpers write Error, Debug and Info events through the NLog logger named "Bravovo", each
 * tagged with an "EventID" property set from the caller's id (default 0). Before every write they
 * try to register a Windows event log source of the same name under "Application", ignoring any
 * failure so the write still happens.
 */
using System;
using NLog;

namespace Bravovo.Framework.LoggingLayer
{
    public class LoggingHelper
    {
        /// <summary>
        /// The private constructor blocks instances, since every member is static.
        /// </summary>
        private LoggingHelper()
        {
        }

        public static void LogException(Exception exception_, int id_ = 0)
        {
            var logger = LogManager.GetLogger("Bravovo");
            CreateSource("Bravovo");
            // Any failure while building or writing the error event is swallowed, so LogException
            // never throws back to its caller.
            try
            {
                var exceptionMessage = "MESSAGE: " + exception_.Message;
                Exception innerException = exception_.InnerException;
                // At most 10 inner messages are appended, so a deeper chain is cut off, and the
                // pieces are joined with no separator.
                for (int i = 0; innerException != null && i < 10; i++)
                {
                    exceptionMessage = exceptionMessage + "INNER MESSAGE: " + innerException.Message;
                    innerException = innerException.InnerException;
                }

                // Only the outermost exception's stack trace is added.
                exceptionMessage = exceptionMessage + "STACK: " + exception_.StackTrace;

                var logEvent = new LogEventInfo(LogLevel.Error, logger.Name, exceptionMessage);
                logEvent.Properties.Add("EventID", id_);
                logger.Log(logEvent);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// There is no try block here, unlike LogException.
        /// </summary>
        public static void LogDebug(string message_, int id_ = 0)
        {
            var logger = LogManager.GetLogger("Bravovo");
            CreateSource("Bravovo");
            var logEvent = new LogEventInfo(LogLevel.Debug, logger.Name, message_);
            logEvent.Properties.Add("EventID", id_);
            logger.Log(logEvent);
        }

        public static void LogMessage(string message_, int id_ = 0)
        {
            var logger = LogManager.GetLogger("Bravovo");
            CreateSource("Bravovo");
            var logEvent = new LogEventInfo(LogLevel.Info, logger.Name, message_);
            logEvent.Properties.Add("EventID", id_);
            logger.Log(logEvent);
        }

        public static void CreateSource(string source_)
        {
            try
            {
                // SourceExists and CreateEventSource can throw, for example without enough rights,
                // and any such exception is ignored.
                if (!System.Diagnostics.EventLog.SourceExists(source_))
                    System.Diagnostics.EventLog.CreateEventSource(source_, "Application");
            }
            catch (Exception)
            {
            }
        }
    }
}
