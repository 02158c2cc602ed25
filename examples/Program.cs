using System;
using System.Linq;

/// <summary>
/// Runs the example of the part named by the first argument with the arguments that follow.
/// </summary>
static class Program
{
    static int Main(string[] args)
    {
        string[] rest = args.Skip(1).ToArray();
        switch (args.Length > 0 ? args[0] : "")
        {
            case "004": return DeviceInformationsExample.Run(rest);
            case "006": return LANNEVANConfigurationExample.Run(rest);
            case "008": return PackageSchedulerExample.Run(rest);
            case "010": return RENTADEXLoggingExample.Run(rest);
            case "011": return RENTADEXExample.Run(rest);
            case "013": return RegistryServiceClientExample.Run(rest);
            case "007": return WUApiLibExample.Run(rest);
        }
        Console.WriteLine("usage: Examples.exe 004|006|007|008|010|011|013 <arguments> (see README.md)");
        return 2;
    }
}
