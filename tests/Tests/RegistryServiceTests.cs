/*
 * Hosts the registry service in-process over plain HTTP and calls it through its generated client.
 * The checks are that several spellings of each hive's root reach the same key, that missing
 * values give null, that a bad path returns as a fault, and that a subkey can be deleted. A second
 * test copies the installer host into a folder whose path has spaces and expects install.bat there
 * to receive that folder as one argument.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;
using Microsoft.Win32;
using XMSCustomBootStrapper.RegistryService;
using XMSInstallerHost;
using Xunit;

public class RegistryServiceTests
{
    [Fact]
    public void TheClientReachesTheRegistryThroughTheHost()
    {
        // Port 0 makes the system pick a free port; the listener stops at once so the service host
        // can bind it.
        TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        string url = "http://localhost:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/RegistryService";
        probe.Stop();
        string subKey = "Software\\RegistryServiceTests\\" + Guid.NewGuid().ToString("N");

        using (ServiceHost host = new ServiceHost(typeof(RegistryService)))
        {
            host.AddServiceEndpoint(typeof(IRegistryService), new BasicHttpBinding(), url);
            host.Open();
            RegistryServiceClient client = new RegistryServiceClient(new BasicHttpBinding(), new EndpointAddress(url));

            client.SetValue("hklm\\" + subKey + "\\Name", "value", RegistryValueKind.String);
            client.SetValue("HKEY_LOCAL_MACHINE\\" + subKey + "\\Count", 42, RegistryValueKind.DWord);
            Assert.Equal("value", client.GetValue("localmachine\\" + subKey + "\\Name"));
            Assert.Equal(42, client.GetValue("hklm\\" + subKey + "\\Count"));
            Assert.Null(client.GetValue("hklm\\" + subKey + "\\Missing"));
            // Nothing is written under the current-user hive for this subkey yet, so the same name
            // there gives null.
            Assert.Null(client.GetValue("hkcu\\" + subKey + "\\Name"));
            client.SetValue("HKEY_CURRENT_USER\\" + subKey + "\\Name", "user", RegistryValueKind.String);
            Assert.Equal("user", client.GetValue("hkcu\\" + subKey + "\\Name"));
            // A path with no backslash fails inside the service and reaches the client as a
            // FaultException.
            Assert.Throws<FaultException>(() => client.SetValue("no-backslash", "value", RegistryValueKind.String));

            // DeleteRegistry takes a subkey with no root word; it gives true while the key exists
            // and false once it is gone.
            Assert.True(client.DeleteRegistry(subKey));
            Assert.False(client.DeleteRegistry(subKey));
            Assert.Null(client.GetValue("hklm\\" + subKey + "\\Name"));
            client.Close();
        }
    }

    [Fact]
    public void TheHostRunsInstallBatWithItsFolderAsOneArgument()
    {
        string bin = Path.Combine(Path.GetTempPath(), "xms host " + Guid.NewGuid().ToString("N"), "bin");
        Directory.CreateDirectory(bin);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XMSInstallerHost.exe"), Path.Combine(bin, "XMSInstallerHost.exe"));
        // A shell script marked executable stands under the .bat name; it writes its second
        // argument into "installed" inside its first, which lands elsewhere if the spaced folder
        // is split into words.
        File.WriteAllText(Path.Combine(bin, "install.bat"), "#!/bin/sh\necho \"$2\" > \"$1/installed\"\n");
        Process.Start("chmod", "+x \"" + Path.Combine(bin, "install.bat") + "\"").WaitForExit();

        Process host = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "XMSInstallerHost.exe") + "\"") { UseShellExecute = false, RedirectStandardInput = true });
        // Closing standard input at once makes any read by the host meet end of stream instead of
        // waiting.
        host.StandardInput.Close();
        Assert.True(host.WaitForExit(30000));

        string installed = Path.Combine(bin, "installed");
        // Polls up to 5 seconds (50 × 100 ms) in case the file appears after the host exits.
        for (int i = 0; i < 50 && !File.Exists(installed); i++) Thread.Sleep(100);
        Assert.Equal("INSTALL", File.ReadAllText(installed).Trim());
    }
}
