using System;
using System.ServiceModel;
using XMSCustomBootStrapper.RegistryService;

/// <summary>
/// 013 URL SUBKEY VALUE: through the running XMSInstallerHost, sets HKLM\SUBKEY\Value to VALUE,
/// reads it back, deletes SUBKEY and reads again.
/// </summary>
static class RegistryServiceClientExample
{
    public static int Run(string[] args)
    {
        RegistryServiceClient client = new RegistryServiceClient(new BasicHttpBinding(), new EndpointAddress(args[0]));
        string valuePath = "hklm\\" + args[1] + "\\Value";
        client.SetValue(valuePath, args[2], Microsoft.Win32.RegistryValueKind.String);
        Console.WriteLine("set:    " + valuePath + " = " + args[2]);
        Console.WriteLine("get:    " + client.GetValue(valuePath));
        Console.WriteLine("delete: " + args[1] + " " + (client.DeleteRegistry(args[1]) ? "deleted" : "not deleted"));
        Console.WriteLine("get:    " + (client.GetValue(valuePath) ?? "(null)"));
        client.Close();
        return 0;
    }
}
