/*
 * Writes messages to a Windows event log under a log name and source taken from settings, first
 * registering the source when the log or the source is missing. The three name properties fill
 * themselves from AppSettingsBase on first use. Each WriteEvent_* overload passes either those
 * defaults or explicit names to WriteEvent. When writing to the event log fails, WriteEvent
 * appends the failure's message to a text file through LogToFile, which does nothing if no file
 * name is configured.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Text;

namespace RENTADEX.Logging
{
    public static class EventLogger
    {
        /// <summary>
        /// Empty strings mark the names as not yet loaded. A setting missing from configuration
        /// leaves its name empty, so the getter consults configuration again on every read.
        /// </summary>
        private static string _logName = string.Empty;
        private static string _applicationName = string.Empty;
        private static string _logFileName = string.Empty;

        /// <summary>
        /// Default Name of the log to use to write events to.
        /// </summary>
        public static string LogName
        {
            get
            {
                if (_logName == null || _logName.Length == 0)
                {
                    // Assigns through the setter so the write happens under its lock. A null
                    // setting is then replaced by an empty string, so the getter never returns
                    // null.
                    LogName = RENTADEX.Configuration.AppSettingsBase.LogName;
                    if (_logName == null) LogName = string.Empty;
                }
                return _logName;
            }
            set
            {
                lock ("EventLogger_LogName")
                    _logName = value;
            }
        }

        /// <summary>
        /// Default Name of this application to identify the source of the log entry.
        /// </summary>
        public static string ApplicationName
        {
            get
            {
                if (_applicationName == null || _applicationName.Length == 0)
                {
                    ApplicationName = RENTADEX.Configuration.AppSettingsBase.ApplicationName;
                    if (_applicationName == null) ApplicationName = string.Empty;
                }
                return _applicationName;
            }
            set
            {
                lock ("EventLogger_AppName")
                    _applicationName = value;
            }
        }

        /// <summary>
        /// Default log file to write events to when the system event log is not an option.
        /// </summary>
        public static string LogFileName
        {
            get
            {
                if (_logFileName == null || _logFileName.Length == 0)
                {
                    LogFileName = RENTADEX.Configuration.AppSettingsBase.LogFileName;
                    if (_logFileName == null) LogFileName = string.Empty;
                }
                return _logFileName;
            }
            set
            {
                lock ("EventLogger_LogFileName")
                    _logFileName = value;
            }
        }

        public static void LogToFile(string logMessage)
        {
            // With no file name configured, the file fallback is off and the message is dropped.
            if (LogFileName.Length == 0) return;

            lock ("EventLogger_LogToFile")
            {
                // File.AppendText creates the file if it does not exist. An I/O error here is not
                // caught, so when LogToFile runs from WriteEvent's catch block, the exception
                // reaches WriteEvent's caller.
                StreamWriter sw = File.AppendText(LogFileName);
                sw.WriteLine(logMessage);
                sw.Close();
            }
        }

        public static void WriteEvent(string logName, string applicationName, string eventText, EventLogEntryType eventType)
        {
            try
            {
                // Registers applicationName as a source of logName when either one is missing.
                // Registration needs permission to create the source, and any failure here or in
                // the write below lands in the catch block.
                if (!EventLog.Exists(logName) || !EventLog.SourceExists(applicationName))
                    EventLog.CreateEventSource(applicationName, logName);

                using (EventLog myLog = new EventLog(logName))
                {
                    myLog.Source = applicationName;
                    // Every entry gets event ID 1; only the entry type tells errors, warnings and
                    // information apart.
                    myLog.WriteEntry(eventText, eventType, 1);
                }
            }
            catch (Exception e)
            {
                // Only the failure's message reaches the file; eventText itself is not written
                // there.
                LogToFile(e.Message);
            }
        }

        /// <summary>
        /// Write an event to the event log using the provided exception information.
        /// </summary>
        public static void WriteEvent_Error(Exception e)
        {
            WriteEvent_Error(string.Empty, e);
        }

        /// <summary>
        /// Write an event to the event log using the provided information plus the exception information.
        /// </summary>
        public static void WriteEvent_Error(string eventText, Exception e)
        {
            // Builds one message from the optional caller text and the exception's source, message
            // and stack trace. For eventText "Import failed", the entry starts "Import failed",
            // then a blank line, then "The following exception occured:". A null or empty
            // eventText leaves out that first part.
            StringBuilder sb = new StringBuilder();

            if (eventText != null && eventText.Length > 0)
            {
                sb.Append(eventText);
                sb.Append("\n\n");
            }
            
            sb.Append("The following exception occured:\n\nException Source: ");
            sb.Append(e.Source);
            sb.Append("\n\nException Message: ");
            sb.Append(e.Message);
            sb.Append("\n\nStack Trace:\n");
            sb.Append(e.StackTrace);

            WriteEvent(LogName, ApplicationName, sb.ToString(), EventLogEntryType.Error);
        }

        /// <summary>
        /// Write an error event to the event log using the provided information.
        /// </summary>
        public static void WriteEvent_Error(string eventText)
        {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Error);
        }

        public static void WriteEvent_Warning(string eventText)
        {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Warning);
        }

        public static void WriteEvent_Information(string eventText)
        {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Information);
        }

        /// <summary>
        /// These three overloads bypass the configured LogName and ApplicationName and write under
        /// the names passed in.
        /// </summary>
        public static void WriteEvent_Error(string logName, string applicationName, string eventText)
        {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Error);
        }

        public static void WriteEvent_Warning(string logName, string applicationName, string eventText)
        {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Warning);
        }

        public static void WriteEvent_Information(string logName, string applicationName, string eventText)
        {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Information);
        }
    }
}
