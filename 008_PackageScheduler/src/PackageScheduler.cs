/*
 * Creates, checks for and removes Windows Task Scheduler jobs that launch a package-processing
 * program, using the TaskScheduler wrapper's ScheduledTasks store and Task objects. Every public
 * method first confirms the Schedule service is running, then opens a ScheduledTasks store, works
 * on tasks by name and disposes the store before returning. Failures are written to the Windows
 * event log and reported as false rather than thrown. The two scheduling methods name a task after
 * the package file without its extension and delete any task of that name first, so scheduling the
 * same package again replaces its job. ScheduleXmsPackageOnce copies a package into a per-job
 * folder and then hands off to SchedulePackageOnce.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using TaskScheduler;
using Task = TaskScheduler.Task;

namespace PackageScheduler
{
    /// <summary>
    /// Stateless: every member is static, and each call opens and disposes its own ScheduledTasks
    /// store, so calls share nothing.
    /// </summary>
    public class PackageScheduler
    {
        /// <summary>
        /// Returns true only when the Schedule service is running and the store lists taskname plus
        /// ".job", e.g. "update" matches "update.job". A name that already carries the suffix is
        /// looked up as "update.job.job".
        /// </summary>
        public static bool PackageExists(string taskname)
        {
            try
            {
            // first, make sure the Task Scheduler service is running.
            try
            {
                // Status is read once, so a service that is stopped, paused or still starting
                // counts as not running. Errors such as the service not being installed go to the
                // catch below.
                using (var tmpService = new ServiceController("Schedule"))
                        if (tmpService.Status != ServiceControllerStatus.Running)
                        {
                            EventLog.WriteEntry("Application", "Task Scheduler Service is not running", EventLogEntryType.Warning);
                            return false;
                        }
            }
            catch (Exception ex)
            {
                string message = string.Format("PackageExists(): {0}", ex.Message);
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                return false;
            }

            // Declared outside the inner try so that its finally can dispose the store. If the
            // constructor throws, the outer catch handles it and there is nothing to dispose.
            ScheduledTasks st;
            // Now see if the task already exists
                st = new ScheduledTasks();

                try
                {
                    string name = taskname + ".job";
                    // Linq Contains compares each name exactly and case-sensitively.
                    return st.GetTaskNames().Contains(name);
                }
                catch (ArgumentException ex)
                {
                    string message = string.Format("PackageExists(): {0}", ex.Message);
                    EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                    return false;
                }
                finally
                {
                    // Runs on both the return path and the caught-exception path, so the store is
                    // released before the result leaves the method.
                    st.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Catches anything else, including a failing ScheduledTasks constructor, and logs
                // the message, source and stack trace in one entry.
                string message = "PackageExists() Error: " + ex.Message + ", Source: " + ex.Source + " , Trace: " + ex.StackTrace;
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                return false;
            }
        }

        /// <summary>
        /// Builds a repeating task that starts appName with package and jobId as command-line
        /// switches every `minutes` minutes. Returns true once the task has been saved and
        /// released.
        /// </summary>
        public static bool SchedulePackage(string appName, string package, string jobId, int minutes)
        {
            // Both start as null so that the outer catch can tell which of them needs releasing.
            ScheduledTasks st = null;
            Task tsNewTask = null;
            try
            {
            try
            {
                using (var tmpService = new ServiceController("Schedule"))
                        if (tmpService.Status != ServiceControllerStatus.Running)
                        {
                            EventLog.WriteEntry("Application", "Task Scheduler Service is not running", EventLogEntryType.Warning);
                            return false;
                        }
            }
            catch (Exception ex)
            {
                string message = string.Format("Task name already exists : {0}", ex.Message);
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                return false;
            }
                
                    // Create a Task
                    st = new ScheduledTasks();
                    try
                    {
                        // Only the file name is used, so packages with the same file name in
                        // different folders share one task name and replace each other's job.
                        string tn = Path.GetFileNameWithoutExtension(package);
                        try
                        {
                            // Removes any earlier task for the same package so that CreateTask
                            // does not meet an existing name. A failure here, for instance when no
                            // such task exists, is only logged, and scheduling continues.
                            st.DeleteTask(tn);
                        }
                        catch (Exception ae)
                        {
                            do
                            {
                                // Walks the exception chain and writes one entry per level,
                                // starting with the outermost.
                                EventLog.WriteEntry("XMSPackageApp", "PackageScheduler: " + ae.Message + Environment.NewLine + ae.StackTrace, EventLogEntryType.Error);
                                ae = ae.InnerException;
                            } while (ae != null);
                        }
                        // First create an Empty Task with a name
                        tsNewTask = st.CreateTask(tn);
                    }
                    catch (ArgumentException ae)
                    {
                        // Reached when Path.GetFileNameWithoutExtension or CreateTask throws
                        // ArgumentException. The store is disposed here because returning from
                        // this catch skips the cleanup in the outer catch.
                        string message = string.Format("Task name already exists : {0}", ae.Message);
                        EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                        st.Dispose();
                        return false;
                    }
                        // Now, we have the task we can set other properties
                        tsNewTask.ApplicationName = appName;
                        // Parameters can be set only if the Application Name is set;
                        // and Parameters can be NULL
                        tsNewTask.Parameters = " /Source:TaskScheduler /Package:" + package + " /JobID:" + jobId;
                        tsNewTask.SetAccountInformation("", null);
                        // Timeout of the process;
                        // Default is 72 hours;
                        tsNewTask.MaxRunTime = new TimeSpan(2, 30, 0);
                        // Priority defaults to the Normal;
                        tsNewTask.Priority = ProcessPriorityClass.Normal;
                        // Task falgs;
                        tsNewTask.Flags = TaskFlags.DeleteWhenDone;
                        // One timestamp feeds the constructor's hour and minute, BeginDate and the
                        // start fields, so they all agree.
                        var presentTime = DateTime.Now;
                        // The third argument of 1 makes the trigger fire every day. With minutes =
                        // 15 and a call at 09:40, it starts at 09:40 and repeats every 15 minutes
                        // across a 1440-minute window, which is 96 starts a day, until EndDate.
                        DailyTrigger newTrigger = new DailyTrigger(
                            (short)presentTime.Hour
                            , (short)presentTime.Minute
                            , 1
                            );
                        // How long the task should run (1 Day)
                        newTrigger.DurationMinutes = 1440;
                        // Interval to repeat the task (minutes)
                        newTrigger.IntervalMinutes = minutes;
                        // When the task should start
                        newTrigger.BeginDate = presentTime;
                        // When the task should expire
                        newTrigger.EndDate = DateTime.Now.AddYears(30);
                        newTrigger.StartHour = (short)presentTime.Hour;
                        newTrigger.StartMinute = (short)presentTime.Minute;
                        // Add the New trigger into the Task Triggers
                        tsNewTask.Triggers.Add(newTrigger);
                        // Save the task before exiting
                        tsNewTask.Save();
                        // When the store and the task are released, the task
                        // gets saved (committed).
                        // Releasing the task
                        tsNewTask.Close();
                        // Releasing the Store
                        st.Dispose();
                        // Quit !!
                        return true;
            }
            catch (Exception ex)
            {
                // Catch-all for failures while setting properties, building the trigger or saving.
                // It releases whichever of the task and the store were created before returning
                // false.
                string message = "SchedulePackage Error: " + ex.Message + ", Source: " + ex.Source +" , Trace: " + ex.StackTrace;
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                if (tsNewTask != null) tsNewTask.Close();
                if (st != null) st.Dispose();
                return false;
            }
        }

        // this method will find and delete a scheduled package based on the taskname.  It has the code to attempt to find the package under a couple of naming conventions.
        public static bool DeleteScheduledPackageTask(string taskname)
        {
            // Returns DeleteTask's own result when a name matches. Returns false when the service
            // is down, when an error is logged, or when neither form of the name is listed.
            try
            {
            // first, make sure the Task Scheduler service is running.
            try
            {
                using (var tmpService = new ServiceController("Schedule"))
                        if (tmpService.Status != ServiceControllerStatus.Running)
                        {
                            EventLog.WriteEntry("Application", "Task Scheduler Service is not running", EventLogEntryType.Warning);
                            return false;
                        }
            }
            catch (Exception ex)
            {
                string message = string.Format("DeleteScheduledPackageTask(): {0}", ex.Message);
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                return false;
            }

            ScheduledTasks st;
            // Now see if the task already exists
                st = new ScheduledTasks();
            
                try
                {
                    // Writes every existing task name to the event log, each as a separate Error
                    // entry, before the lookup.
                    foreach (string sd in st.GetTaskNames())
                    {
                        string message = string.Format("task scheduler task: {0}", sd);
                        EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                    }
                    string name = taskname + ".job";
                    // The ".job" form is tried first, so a caller passing "update" deletes
                    // "update.job". The bare name is the fallback and matches a caller that
                    // already passed "update.job". The store is queried afresh for each check.
                    if (st.GetTaskNames().Contains(name))
                    {
                        return st.DeleteTask(name);
                    }
                    if(st.GetTaskNames().Contains(taskname))
                    {
                        return st.DeleteTask(taskname);
                    }
                }
                catch (ArgumentException ex)
                {
                    string message = string.Format("DeleteScheduledPackageTask(): {0}", ex.Message);
                    EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                    return false;
                }
                finally
                {
                    // Disposes the store on every path out of the try, including the fall-through
                    // to the final return false.
                    st.Dispose();
                }
            }
            catch (Exception ex)
            {
                string message = "DeleteScheduledPackageTask() Error: " + ex.Message + ", Source: " + ex.Source + " , Trace: " + ex.StackTrace;
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                return false;
            }
            // Reached only when neither form of the name was listed.
            return false;
        }

        #region Scheduled Once

        /// <summary>
        /// Same setup as SchedulePackage, but with a one-shot trigger: minutes is the delay before
        /// the single run, not a repeat interval.
        /// </summary>
        public static bool SchedulePackageOnce(string appName, string package, string jobId, int minutes)
        {
            ScheduledTasks st = null;
            Task tsNewTask = null;
            try
            {
                try
                {
                    using (var tmpService = new ServiceController("Schedule"))
                        if (tmpService.Status != ServiceControllerStatus.Running)
                        {
                            EventLog.WriteEntry("Application", "Task Scheduler Service is not running", EventLogEntryType.Warning);
                            return false;
                        }
                }
                catch (Exception ex)
                {
                    string message = string.Format("Task name already exists : {0}", ex.Message);
                    EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                    return false;
                }

                // Create a Task
                st = new ScheduledTasks();
                try
                {
                    // Task name is the package file name without its extension, e.g. "update.pak"
                    // becomes "update", the form PackageExists and DeleteScheduledPackageTask look
                    // up with ".job" appended.
                    string tn = Path.GetFileNameWithoutExtension(package);
                    try
                    {
                        st.DeleteTask(tn);
                    }
                    catch (Exception ae)
                    {
                        do
                        {
                            EventLog.WriteEntry("XMSPackageApp", "PackageScheduler: " + ae.Message + Environment.NewLine + ae.StackTrace, EventLogEntryType.Error);
                            ae = ae.InnerException;
                        } while (ae != null);
                    }
                    // First create an Empty Task with a name
                    tsNewTask = st.CreateTask(tn);
                }
                catch (ArgumentException ae)
                {
                    string message = string.Format("Task name already exists : {0}", ae.Message);
                    EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                    st.Dispose();
                    return false;
                }
                    // Now, we have the task we can set other properties
                    tsNewTask.ApplicationName = appName;
                    // Parameters can be set only if the Application Name is set;
                    // and Parameters can be NULL
                    tsNewTask.Parameters = " /Source:TaskScheduler /Package:" + package + " /JobID:" + jobId;
                    tsNewTask.SetAccountInformation("", null);
                    // Timeout of the process;
                    // Default is 72 hours;
                    tsNewTask.MaxRunTime = new TimeSpan(2, 30, 0);
                    // Priority defaults to the Normal;
                    tsNewTask.Priority = ProcessPriorityClass.Normal;
                    // Task falgs;
                    tsNewTask.Flags = TaskFlags.DeleteWhenDone;
                    var presentTime = DateTime.Now;
                    
                    // Fires once at the call time plus minutes, e.g. minutes = 5 at 14:00 runs at
                    // 14:05. Together with DeleteWhenDone, no recurring job remains.
                    RunOnceTrigger newTrigger = new RunOnceTrigger(presentTime.AddMinutes(minutes));
                    
                    // Add the New trigger into the Task Triggers
                    tsNewTask.Triggers.Add(newTrigger);
                    // Save the task before exiting
                    tsNewTask.Save();
                    // When the store and the task are released, the task
                    // gets saved (committed).
                    // Releasing the task
                    tsNewTask.Close();
                    // Releasing the Store
                    st.Dispose();
                    // Quit !!
                    return true;
            }
            catch (Exception ex)
            {
                // Releases whichever of the task and the store were created, then reports false.
                string message = "SchedulePackage Error: " + ex.Message + ", Source: " + ex.Source +" , Trace: " + ex.StackTrace;
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
                if (tsNewTask != null) tsNewTask.Close();
                if (st != null) st.Dispose();
                return false;
            }
        }

        /// <summary>
        /// Schedules an XMS package
        /// </summary>
        /// <param name="xmsRootFolder">The XMS folder, typically %SpxInstallDir%</param>
        /// <param name="packageName">The package name including the file extension .pak</param>
        /// <param name="startMinutes">When to start the scheduled task</param>
        /// <returns>true if the package was scheduled, otherwise false</returns>
        public static bool ScheduleXmsPackageOnce(string xmsRootFolder, string packageName, int startMinutes)
        {
            // Every failure, including the explicit null check below and any I/O error, is caught
            // here, logged and turned into false.
            try
            {
                if (packageName == null)
                {
                    throw new ArgumentNullException("packageName");
                }

                // The agent path is built by plain concatenation, so xmsRootFolder is used without
                // a trailing backslash. Whether the executable exists is not checked here.
                string xmsPackageAgentPath = xmsRootFolder + @"\Bin\Rentadex.PackageAgent.exe";
                packageName.Replace(".pak","");
                var container = packageName.Split('\\');
                string jobId = container[container.Length - 2];
                string packageFile = container[container.Length - 1];
                string scheduledFilesFolder = xmsRootFolder + @"\ScheduledFiles\" + jobId;
                string root = xmsRootFolder + @"\ScheduledFiles";
                if (!Directory.Exists(root))
                {
                    Directory.CreateDirectory(root);
                }
                // Deleting and then recreating the job folder leaves only the new copy in it, so
                // File.Copy, which does not overwrite, cannot meet an existing file.
                if (Directory.Exists(scheduledFilesFolder))
                {
                    // wipe it out
                    Directory.Delete(scheduledFilesFolder, true);
                }
                Directory.CreateDirectory(scheduledFilesFolder);
                string destFileName = scheduledFilesFolder + "\\" + packageFile;
                File.Copy(packageName, destFileName);
                // Only the file name is passed on, so the task is named "update" and the agent
                // receives /Package:update.pak /JobID:1234. The copy's full path is not written
                // into the task.
                return SchedulePackageOnce(xmsPackageAgentPath, packageFile, jobId, startMinutes);
            }
            catch (Exception ex)
            {
                string message = "ScheduleXmsPackageOnceInMinutes Error: " + ex.Message + ", Source: " + ex.Source + " , Trace: " + ex.StackTrace;
                EventLog.WriteEntry("Application", message, EventLogEntryType.Error);
            }
            return false;
        }
        #endregion //Scheduled Once

    }
}
