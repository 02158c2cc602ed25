using System;
using LANNEVAN.Configuration;

/// <summary>
/// 006 KEY: reads KEY from the appSettings of Examples.exe.config.
/// </summary>
static class LANNEVANConfigurationExample
{
    public static int Run(string[] args)
    {
        Console.WriteLine(args[0] + " = " + (ConfigSettingsBase.GetConfigKey(args[0]) ?? "(not set)"));
        return 0;
    }
}
