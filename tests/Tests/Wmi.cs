using System;
using System.IO;

/// <summary>
/// Writes a WMI stand-in data file of the given instances and points WMI_DATA at it.
/// </summary>
static class Wmi
{
    public static void Use(string instances)
    {
        string path = Path.Combine(Path.GetTempPath(), "wmi-" + Guid.NewGuid() + ".xml");
        File.WriteAllText(path, "<Wmi>" + instances + "</Wmi>");
        Environment.SetEnvironmentVariable("WMI_DATA", path);
    }
}
