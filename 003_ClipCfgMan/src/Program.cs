/*
 * Sets up file logging, then either writes a decrypted copy of the LCF when given -Decrypt or runs
 * the backup, in derived mode when given -CreateLCF. Any exception that reaches Main is logged and
 * ends the process with exit code 1.
 */
using System;
using ClipCfgMan.Properties;
using System.Diagnostics;

namespace ClipCfgMan
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                // Logging is attached first so that every later trace line, including those from
                // Backup, goes to the log file.
                initializeLog();

                Trace.WriteLine(new string('-', 40));
                Trace.WriteLine("ClipCfgMan Start @ "+DateTime.Now);

                bool derivedMode = (1 == args.Length && Constants.DerivedMode == args[0]);
                Trace.WriteLine(string.Format("Derived mode is: {0}", derivedMode ? "ON" : "OFF"));

                // The decrypted text is reparsed and saved as XML next to the LCF; this path
                // returns without writing the finish line.
                if (1 == args.Length && Constants.DecryptMode == args[0])
                {
                    string decryptedLcf = FileCrypt.Decrypt(Constants.lcfFilePath);
                    XmlHelper.stringToXml(decryptedLcf).Save(Constants.lcfDecryptedFilePath);
                    return;
                }

                // A false result is only logged; the process still ends with exit code 0.
                bool done = ClipCfgManBackup.Backup(derivedMode);
                if (!done)
                {
                    Trace.WriteLine("Backup operation was not complete");
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR: " + e.Message);
                Trace.WriteLine("ClipCfgMan Finish @ " + DateTime.Now);
                Environment.Exit(1);
            }

            Trace.WriteLine("ClipCfgMan Finish @ " + DateTime.Now);
            Environment.Exit(0);
        }

        /// <summary>
        /// Adds a listener that writes trace output to the log file in the ClipCfgMan folder under
        /// the all-users profile.
        /// </summary>
        private static void initializeLog()
        {
            DefaultTraceListener log = new DefaultTraceListener();
            log.LogFileName = Constants.logFilePath;
            log.TraceOutputOptions = TraceOptions.Timestamp;
            log.TraceOutputOptions = TraceOptions.Callstack;

            Trace.Listeners.Add(log);
        }
    }
}
