/*
 * Tests the static package scheduler through environment variables. SCHEDULED_TASKS_FOLDER points
 * the task store at a fresh temp folder, where each task is a text file named after the package
 * with ".job". SERVICE_STATUS_Schedule sets whether the scheduler service reads as running. While
 * it reads as stopped, every call returns false and the store is left untouched.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;
using Scheduler = PackageScheduler.PackageScheduler;

public class PackageSchedulerTests
{
    /// <summary>
    /// A new folder per test instance, so job files from one test never reach another.
    /// </summary>
    private readonly string m_tasks = Path.Combine(Path.GetTempPath(), "tasks-" + Guid.NewGuid().ToString("N"));

    public PackageSchedulerTests()
    {
        Environment.SetEnvironmentVariable("SCHEDULED_TASKS_FOLDER", m_tasks);
        // Reset to Running before every test, because the last test switches it to Stopped.
        Environment.SetEnvironmentVariable("SERVICE_STATUS_Schedule", "Running");
    }

    private string Job(string name)
    {
        return File.ReadAllText(Path.Combine(m_tasks, name + ".job"));
    }

    [Fact]
    public void APackageIsScheduledThroughTheDayFoundAndDeleted()
    {
        // report.pak becomes report.job, which repeats every 30 minutes for 1440 minutes, a whole
        // day.
        Assert.True(Scheduler.SchedulePackage("agent.exe", "report.pak", "7", 30));

        Assert.Contains("Parameters= /Source:TaskScheduler /Package:report.pak /JobID:7", Job("report"));
        Assert.Contains("repeated every 30 minutes for 1440 minutes", Job("report"));
        Assert.True(Scheduler.PackageExists("report"));
        Assert.False(Scheduler.PackageExists("other"));
        Assert.True(Scheduler.DeleteScheduledPackageTask("report"));
        Assert.False(Scheduler.PackageExists("report"));
        // A second delete finds nothing and returns false.
        Assert.False(Scheduler.DeleteScheduledPackageTask("report"));
    }

    [Fact]
    public void SchedulingAgainReplacesTheTaskAndRunsOnce()
    {
        // Only the file name of the full Windows path names the job.
        Assert.True(Scheduler.SchedulePackage("agent.exe", "C:\\drop\\report.pak", "7", 30));
        Assert.True(Scheduler.SchedulePackageOnce("agent.exe", "C:\\drop\\report.pak", "8", 15));

        // The one-shot call replaces the repeating task instead of adding a second file.
        Assert.Equal(new[] { "report.job" }, Directory.GetFiles(m_tasks).Select(Path.GetFileName));
        Assert.Contains("/JobID:8", Job("report"));
        // Only the date and the hour are compared, since the minute written depends on when the
        // call ran.
        Assert.Contains("Trigger=Once at " + DateTime.Now.AddMinutes(15).ToString("yyyy-MM-dd HH:"), Job("report"));
        // The name is also accepted with its ".job" extension.
        Assert.True(Scheduler.DeleteScheduledPackageTask("report.job"));
    }

    [Fact]
    public void AnXmsPackageIsCopiedUnderItsJobIdAndScheduledForTheAgent()
    {
        string root = Path.Combine(Path.GetTempPath(), "xms-" + Guid.NewGuid().ToString("N"));
        // The folder above the package, 42, becomes the job ID.
        Directory.CreateDirectory(Path.Combine(root, "drop", "42"));
        File.WriteAllText(Path.Combine(root, "drop", "42", "report.pak"), "package");
        // Backslash form of the root, as it appears in the job's ApplicationName.
        string winRoot = root.Replace('/', '\\');

        // The package is copied to ScheduledFiles/42 under the root, and the job runs the agent
        // from the root's Bin folder.
        Assert.True(Scheduler.ScheduleXmsPackageOnce(winRoot, winRoot + "\\drop\\42\\report.pak", 5));

        Assert.Equal("package", File.ReadAllText(Path.Combine(root, "ScheduledFiles", "42", "report.pak")));
        Assert.Contains("ApplicationName=" + winRoot + "\\Bin\\Rentadex.PackageAgent.exe", Job("report"));
        Assert.Contains("/Package:report.pak /JobID:42", Job("report"));
        // A bare file name with no job-ID folder, and null, both return false.
        Assert.False(Scheduler.ScheduleXmsPackageOnce(winRoot, "report.pak", 5));
        Assert.False(Scheduler.ScheduleXmsPackageOnce(winRoot, null, 5));
    }

    [Fact]
    public void NothingIsScheduledWhileTheServiceIsStopped()
    {
        Assert.True(Scheduler.SchedulePackage("agent.exe", "report.pak", "7", 30));
        Environment.SetEnvironmentVariable("SERVICE_STATUS_Schedule", "Stopped");

        // False even though report.job is still on disk.
        Assert.False(Scheduler.PackageExists("report"));
        Assert.False(Scheduler.SchedulePackage("agent.exe", "new.pak", "7", 30));
        Assert.False(Scheduler.SchedulePackageOnce("agent.exe", "new.pak", "7", 30));
        Assert.False(Scheduler.DeleteScheduledPackageTask("report"));
        string root = Path.Combine(Path.GetTempPath(), "xms-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(root, "42"));
        File.WriteAllText(Path.Combine(root, "42", "new.pak"), "package");
        Assert.False(Scheduler.ScheduleXmsPackageOnce(root.Replace('/', '\\'), root.Replace('/', '\\') + "\\42\\new.pak", 5));
        // report.job is still the only file, so the refused calls neither added nor deleted
        // anything.
        Assert.Equal(new[] { "report.job" }, Directory.GetFiles(m_tasks).Select(Path.GetFileName));
        // MONO_EVENTLOG_TYPE holds "local:" followed by the event-log folder. Its Application
        // subfolder holds the entries.
        string log = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length), "Application");
        // Requires the not-running message in at least four log files, out of the six calls
        // refused above.
        Assert.True(Directory.GetFiles(log, "*.log").Count(f => File.ReadAllText(f).Contains("Task Scheduler Service is not running")) >= 4);
    }
}
