/*
 * Writes messages to the Windows event log and appends text lines to a file as a fallback. The log
 * name, source name and file path are static settings read lazily from AppSettingsBase unless a
 * caller assigns them first. The WriteEvent_* overloads fill in the configured names and a fixed
 * entry type, then call WriteEvent or WriteEventId. Those register the source if needed, write the
 * entry and send any failure's message to LogToFile. The exception overloads format the exception
 * and recurse into its inner exceptions.
 */
namespace RENTADEX.Logging {
    using System.Text;
    using System.Diagnostics;
    using RENTADEX.Configuration;

    public static class EventLogger {

        /// <summary>
        /// While the backing field is null or empty, each read reloads it from AppSettingsBase, so
        /// an empty configured value is re-queried every time. A null from configuration is stored
        /// as an empty string, so callers never receive null.
        /// </summary>
        public static string LogName {
            get {
                if (string.IsNullOrEmpty(_logName)) {
                    LogName = AppSettingsBase.LogName;
                    if (_logName == null) { LogName = string.Empty; }
                }
                return _logName;
            }
            set {
                // Each setter locks on its own string literal, so assignments to different
                // settings do not wait on one another.
                lock ("EventLogger_LogName") {
                    _logName = value;
                }
            }
        }

        /// <summary>
        /// Resolved the same way as LogName and used as the event source name.
        /// </summary>
        public static string ApplicationName {
            get {
                if (string.IsNullOrEmpty(_applicationName)) {
                    ApplicationName = AppSettingsBase.ApplicationName;
                    if (_applicationName == null) { ApplicationName = string.Empty; }
                }
                return _applicationName;
            }
            set {
                lock ("EventLogger_AppName") {
                    _applicationName = value;
                }
            }
        }

        /// <summary>
        /// Resolved like LogName; an empty value makes LogToFile do nothing.
        /// </summary>
        public static string LogFileName {
            get {
                if (string.IsNullOrEmpty(_logFileName)) {
                    LogFileName = AppSettingsBase.LogFileName;
                    if (_logFileName == null) { LogFileName = string.Empty; }
                }
                return _logFileName;
            }
            set {
                lock ("EventLogger_LogFileName") {
                    _logFileName = value;
                }
            }
        }

        public static void LogToFile(string logMessage) {
            // With no path configured, failure messages caught in WriteEvent are dropped.
            if (LogFileName.Length == 0) return;

            lock ("EventLogger_LogToFile") {
                // AppendText creates the file if it is absent and writes at its end, so each call
                // adds logMessage plus a newline.
                using (System.IO.StreamWriter sw = System.IO.File.AppendText(LogFileName)) {
                    sw.WriteLine(logMessage);
                    sw.Close();
                }
            }
        }

        public static void WriteEvent(string logName, string applicationName, string eventText, EventLogEntryType eventType) {
            try {
                // The source is only checked when the log exists; if either is missing, the source
                // is registered to logName before writing.
                if (!EventLog.Exists(logName) || !EventLog.SourceExists(applicationName))
                    EventLog.CreateEventSource(applicationName, logName);

                using (EventLog EL = new EventLog(logName) { Source = applicationName }) {
                    // Entries written here always carry event ID 1; WriteEventId takes an ID from
                    // the caller.
                    EL.WriteEntry(eventText, eventType, 1);
                    // Applied after every write, so once the log is full its oldest entries are
                    // overwritten.
                    EL.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0);
                }
            } catch (System.Exception ex) {
                // Any failure, including registration or permission errors, is reduced to its
                // message and appended to the file instead of reaching the caller.
                LogToFile(ex.Message);
            }
        }

        public static void WriteEvent_Error(System.Exception e) {
            WriteEvent_Error(string.Empty, e);
        }

        public static void WriteEvent_Error(string eventText, System.Exception e) {
            StringBuilder eventTextBuilder = new StringBuilder();

            if (!string.IsNullOrEmpty(eventText)) {
                eventTextBuilder.Append(eventText);
                eventTextBuilder.Append("\n\n");
            }

            // The header is written even when e is null.
            eventTextBuilder.Append("The following exception occurred:\n\nException Source: ");

            if (e != null) {
                eventTextBuilder.Append(e.Source);
                eventTextBuilder.Append("\n\nException Message: ");
                eventTextBuilder.Append(e.Message);
                eventTextBuilder.Append("\n\nStack Trace:\n");
                eventTextBuilder.Append(e.StackTrace);
            } else {
                eventTextBuilder.Append("\n\nException value is null");
            }

            WriteEvent(LogName, ApplicationName, eventTextBuilder.ToString(), EventLogEntryType.Error);

            // Each inner exception becomes its own Error entry titled Inner Exception. For
            // example, an exception wrapping one that wraps a third yields three entries,
            // outermost first.
            if (e != null && e.InnerException != null)
                WriteEvent_Error("Inner Exception", e.InnerException);
        }

        public static void WriteEvent_Error(string eventText) {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Error);
        }

        public static void WriteEvent_Warning(string eventText) {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Warning);
        }

        public static void WriteEvent_Information(string eventText) {
            WriteEvent(LogName, ApplicationName, eventText, EventLogEntryType.Information);
        }

        public static void WriteEvent_Error(string logName, string applicationName, string eventText) {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Error);
        }

        public static void WriteEvent_Warning(string logName, string applicationName, string eventText) {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Warning);
        }

        public static void WriteEvent_Information(string logName, string applicationName, string eventText) {
            WriteEvent(logName, applicationName, eventText, EventLogEntryType.Information);
        }

        public static void WriteEventId(string logName, string applicationName, string eventText, EventLogEntryType eventType, int eventId) {
            try {
                if (!EventLog.Exists(logName) || !EventLog.SourceExists(applicationName))
                    EventLog.CreateEventSource(applicationName, logName);

                using (EventLog EL = new EventLog(logName) { Source = applicationName }) {
                    EL.WriteEntry(eventText, eventType, eventId);
                    EL.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0);
                }
            } catch (System.Exception ex) {
                LogToFile(ex.Message);
            }
        }

        public static void WriteEvent_ErrorId(string eventText, int eventId) {
            WriteEventId(LogName, ApplicationName, eventText, EventLogEntryType.Error, eventId);
        }

        public static void WriteEvent_WarningId(string eventText, int eventId) {
            WriteEventId(LogName, ApplicationName, eventText, EventLogEntryType.Warning, eventId);
        }

        public static void WriteEvent_InformationId(string eventText, int eventId) {
            WriteEventId(LogName, ApplicationName, eventText, EventLogEntryType.Information, eventId);
        }

        /// <summary>
        /// These start empty, so the first read of each property pulls its value from
        /// configuration.
        /// </summary>
        private static string _logName = string.Empty;
        private static string _applicationName = string.Empty;
        private static string _logFileName = string.Empty;

    }
}
