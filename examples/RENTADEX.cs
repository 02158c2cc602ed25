/*
 * Demo commands for the RENTADEX utility library, picked by the first argument: wireless, network
 * and battery readings; three application settings; a registry value, optionally written, then
 * read; a text converted into a typed property by reflection; a hash; and an information event log
 * entry. Each branch prints what it gets and returns 0, and an unrecognised command returns 2.
 */
using System;
using System.Drawing;
using RENTADEX.Configuration;
using RENTADEX.Logging;
using RENTADEX.Utility;

/// <summary>
/// 011 systeminfo | 011 settings | 011 registry KEY [VALUE] | 011 convert Colour|Flag|Day TEXT |
/// 011 hash TEXT | 011 log TEXT
/// </summary>
static class RENTADEXExample
{
    public static int Run(string[] args)
    {
        switch (args[0])
        {
            case "systeminfo":
                Console.WriteLine("signal strength: " + SystemInfo.WirelessNetworkSignalStrength);
                Console.WriteLine("SSID: " + SystemInfo.WirelessNetworkSSID);
                Console.WriteLine("mode: " + SystemInfo.WirelessNetworkMode);
                Console.WriteLine("IP addresses: " + SystemInfo.IP_Addresses_String);
                Console.WriteLine("battery: " + SystemInfo.BatteryStrength);
                return 0;
            case "settings":
                Console.WriteLine("ApplicationName: " + AppSettingsBase.ApplicationName);
                Console.WriteLine("DBConnectionString: " + AppSettingsBase.DBConnectionString);
                Console.WriteLine("EnableGoogleAnalytics: " + AppSettingsBase.EnableGoogleAnalytics);
                return 0;
            case "registry":
                // A value is written only when a third argument is given; the read happens either
                // way, so "registry KEY" alone just shows the current value.
                if (args.Length > 2) RegistryHelper.SetValue(args[1], args[2]);
                Console.WriteLine(args[1] + " = " + (RegistryHelper.GetValue(args[1]) ?? "(null)"));
                return 0;
            case "convert":
                Target target = new Target();
                // ReflectionHelper fills the property named by args[1] from the text in args[2].
                // The value is then read back through reflection, so the printed value is whatever
                // the helper stored, e.g. "convert Flag true" prints "Flag = " with the stored
                // bool.
                ReflectionHelper.SetPropertyFromStringValue(target, args[1], args[2]);
                Console.WriteLine(args[1] + " = " + typeof(Target).GetProperty(args[1]).GetValue(target, null));
                return 0;
            case "hash":
                Console.WriteLine(EncryptionHelper.GetHashValue(args[1]));
                return 0;
            case "log":
                EventLogger.WriteEvent_Information(args[1]);
                // The log name and application name printed here are read from EventLogger itself,
                // not from the arguments.
                Console.WriteLine("written to the event log " + EventLogger.LogName + " as " + EventLogger.ApplicationName);
                return 0;
        }
        return 2;
    }

    /// <summary>
    /// Offers three properties of different kinds, a struct (Color), a bool and an enum
    /// (DayOfWeek), so each kind of string conversion can be tried by name.
    /// </summary>
    public class Target
    {
        public Color Colour { get; set; }
        public bool Flag { get; set; }
        public DayOfWeek Day { get; set; }
    }
}
