extern alias RENTADEXLogging;
using System;
using EventLogger = RENTADEXLogging::RENTADEX.Logging.EventLogger;

/// <summary>
/// 010 error|warning|information TEXT [ID] | 010 exception TEXT INNER: writes through the fuller
/// EventLogger; an exception is written with its inner exception as a second entry.
/// </summary>
static class RENTADEXLoggingExample
{
    public static int Run(string[] args)
    {
        switch (args[0])
        {
            case "error": if (args.Length > 2) EventLogger.WriteEvent_ErrorId(args[1], int.Parse(args[2])); else EventLogger.WriteEvent_Error(args[1]); break;
            case "warning": if (args.Length > 2) EventLogger.WriteEvent_WarningId(args[1], int.Parse(args[2])); else EventLogger.WriteEvent_Warning(args[1]); break;
            case "information": if (args.Length > 2) EventLogger.WriteEvent_InformationId(args[1], int.Parse(args[2])); else EventLogger.WriteEvent_Information(args[1]); break;
            case "exception": EventLogger.WriteEvent_Error(args[1], new ApplicationException("outer", new ApplicationException(args[2]))); break;
            default: return 2;
        }
        Console.WriteLine("written to the event log " + EventLogger.LogName + " as " + EventLogger.ApplicationName + " (fall-back file: " + EventLogger.LogFileName + ")");
        return 0;
    }
}
