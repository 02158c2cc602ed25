using System;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using Microsoft.Win32;
using XMSCustomBootStrapper.RegistryService;
using XMSInstallerHost;
using Xunit;

public class RegistryServiceTests
{
    [Fact]
    public void TheClientReachesTheRegistryThroughTheHost()
    {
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
            Assert.Null(client.GetValue("hkcu\\" + subKey + "\\Name"));

            Assert.True(client.DeleteRegistry(subKey));
            Assert.False(client.DeleteRegistry(subKey));
            Assert.Null(client.GetValue("hklm\\" + subKey + "\\Name"));
            client.Close();
        }
    }
}
