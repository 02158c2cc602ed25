/*
 * Runs install.bat from the folder holding the running assembly, passing that folder and the word
 * INSTALL, and logs each step to the event log. Any exception is logged as an error and swallowed,
 * so the caller carries on.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.IO;

namespace XMSInstallerHost
{
    public class ProxyService
    {
        public static void InstallService()
        {
            try
            {
                string dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM /dd/yyyy hh:mm:ss.fff tt") + "  InstallService: " + dir + "\\install.bat   ", EventLogEntryType.Information);

                // Execeute install.bat.
                Process process = new Process();
                process.StartInfo.FileName = dir + "\\install.bat";
                // For a folder C:\App the arguments become "C:\App" INSTALL; the quotes keep a
                // path with spaces as one argument.
                process.StartInfo.Arguments = string.Format("\"{0}\" {1}", dir, "INSTALL");
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.Verb = "runas";
                process.StartInfo.CreateNoWindow = false;
                process.Start();
                // Dispose only frees the process handle, with no wait, so this returns while the
                // batch file may still run.
                process.Dispose();

                EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM /dd/yyyy hh:mm:ss.fff tt") + "  Process Start.  ", EventLogEntryType.Information);
            }
            catch (Exception e)
            {
                EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM /dd/yyyy hh:mm:ss.fff tt") + e.ToString(), EventLogEntryType.Error);
            }
        }
    }
}
