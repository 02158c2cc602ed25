// Stand-in for the Windows Task Scheduler wrapper (namespace TaskScheduler), a host service that
// isn't here. Each task is a plain text file "<name>.job" in the folder that the
// SCHEDULED_TASKS_FOLDER environment variable names, holding what was set on it. It runs no task.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace TaskScheduler
{
    [Flags]
    public enum TaskFlags
    {
        /// <summary>
        /// Only DeleteWhenDone is defined here, unlike the wrapper's TaskFlags, which also carries
        /// the Task Scheduler's other task flags such as Interactive and Disabled.
        /// </summary>
        DeleteWhenDone = 0x2
    }

    public class ScheduledTasks : IDisposable
    {
        internal static string Folder
        {
            get { return Directory.CreateDirectory(Environment.GetEnvironmentVariable("SCHEDULED_TASKS_FOLDER")).FullName; }
        }

        public string[] GetTaskNames()
        {
            return Directory.GetFiles(Folder, "*.job").Select(Path.GetFileName).ToArray();
        }

        public Task CreateTask(string name)
        {
            if (File.Exists(Task.PathOf(name))) throw new ArgumentException("The task " + name + " already exists");
            return new Task(name);
        }

        public bool DeleteTask(string name)
        {
            string path = Task.PathOf(name.EndsWith(".job") ? name.Substring(0, name.Length - 4) : name);
            if (!File.Exists(path)) return false;
            File.Delete(path);
            return true;
        }

        public void Dispose()
        {
        }
    }

    public class Task
    {
        private readonly string m_strName;
        private string m_strAccount;

        internal Task(string name)
        {
            m_strName = name;
        }

        internal static string PathOf(string name)
        {
            return Path.Combine(ScheduledTasks.Folder, name + ".job");
        }

        public string ApplicationName { get; set; }
        public string Parameters { get; set; }
        public TimeSpan MaxRunTime { get; set; }
        public ProcessPriorityClass Priority { get; set; }
        public TaskFlags Flags { get; set; }
        public List<Trigger> Triggers { get; } = new List<Trigger>();

        /// <summary>
        /// The password argument is ignored and never written to the .job file; the Task Scheduler
        /// stores it with the account it runs the task under.
        /// </summary>
        public void SetAccountInformation(string accountName, string password)
        {
            m_strAccount = accountName;
        }

        public void Save()
        {
            File.WriteAllLines(PathOf(m_strName), new[]
            {
                "ApplicationName=" + ApplicationName,
                "Parameters=" + Parameters,
                "Account=" + m_strAccount,
                "Flags=" + Flags,
                "MaxRunTime=" + MaxRunTime,
                "Priority=" + Priority
            }.Concat(Triggers.Select(t => "Trigger=" + t)));
        }

        public void Close()
        {
        }
    }

    public abstract class Trigger
    {
    }

    public class DailyTrigger : Trigger
    {
        public DailyTrigger(short hour, short minutes, short daysInterval)
        {
            StartHour = hour;
            StartMinute = minutes;
            DaysInterval = daysInterval;
        }

        public short StartHour { get; set; }
        public short StartMinute { get; set; }
        public short DaysInterval { get; set; }
        public int DurationMinutes { get; set; }
        public int IntervalMinutes { get; set; }
        public DateTime BeginDate { get; set; }
        public DateTime EndDate { get; set; }

        public override string ToString()
        {
            return string.Format("Daily at {0:00}:{1:00} every {2} day(s), repeated every {3} minutes for {4} minutes, from {5:yyyy-MM-dd} to {6:yyyy-MM-dd}",
                StartHour, StartMinute, DaysInterval, IntervalMinutes, DurationMinutes, BeginDate, EndDate);
        }
    }

    public class RunOnceTrigger : Trigger
    {
        private readonly DateTime m_runTime;

        public RunOnceTrigger(DateTime runTime)
        {
            m_runTime = runTime;
        }

        public override string ToString()
        {
            return string.Format("Once at {0:yyyy-MM-dd HH:mm}", m_runTime);
        }
    }
}
