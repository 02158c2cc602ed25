using System;

/// <summary>
/// 008 exists NAME | schedule APP PACKAGE JOBID MINUTES | once APP PACKAGE JOBID MINUTES |
/// xms XMSROOT PACKAGEPATH MINUTES | delete NAME
/// </summary>
static class PackageSchedulerExample
{
    public static int Run(string[] args)
    {
        bool result;
        switch (args[0])
        {
            case "exists": result = PackageScheduler.PackageScheduler.PackageExists(args[1]); break;
            case "schedule": result = PackageScheduler.PackageScheduler.SchedulePackage(args[1], args[2], args[3], int.Parse(args[4])); break;
            case "once": result = PackageScheduler.PackageScheduler.SchedulePackageOnce(args[1], args[2], args[3], int.Parse(args[4])); break;
            case "xms": result = PackageScheduler.PackageScheduler.ScheduleXmsPackageOnce(args[1], args[2], int.Parse(args[3])); break;
            case "delete": result = PackageScheduler.PackageScheduler.DeleteScheduledPackageTask(args[1]); break;
            default: return 2;
        }
        Console.WriteLine(args[0] + ": " + result);
        return 0;
    }
}
