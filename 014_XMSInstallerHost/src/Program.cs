using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.ServiceModel;

namespace XMSInstallerHost
{
    public class Program
    {
        public static string eventLogSource = "Application";
        public static void Main()
        {
            var dateFormat = "MM/dd/yyyy hh:mm:ss.fff tt";
            try
            {
                EventLog.WriteEntry(eventLogSource, DateTime.Now.ToString(dateFormat) + "  XMS Installer Host: Main()", EventLogEntryType.Information);

                ProxyService.InstallService();

                EventLog.WriteEntry(eventLogSource, DateTime.Now.ToString(dateFormat) + "  Installed Service.", EventLogEntryType.Information);

                // The WCF service is created with the RegistryService type.
                using (ServiceHost serviceHost = new ServiceHost(typeof(RegistryService)))
                {
                    if (serviceHost.State == CommunicationState.Opened || serviceHost.State == CommunicationState.Opening)
                    {
                        serviceHost.Close();
                    }

                    EventLog.WriteEntry(eventLogSource, DateTime.Now.ToString(dateFormat) + "  serviceHost.Open()", EventLogEntryType.Information);

                    // Open() tells the WCF service to listen for incoming requests. The serviceHost
                    // object starts an instance of the service according to configured behavior
                    // and context settings, and creates all configured endpoint listeners.
                    serviceHost.Open();

                    EventLog.WriteEntry(eventLogSource, DateTime.Now.ToString(dateFormat) + " Service is Ready.", EventLogEntryType.Information);
                    // This indicates the WCF service has successfully initialized to run.
                    Console.WriteLine("The service is ready.");
                    Console.WriteLine("Press <ENTER> to terminate service.");
                    Console.WriteLine();
                    Console.ReadLine();
                }
            }
            catch (Exception e)
            {
                EventLog.WriteEntry(eventLogSource, DateTime.Now.ToString(dateFormat) + e.ToString(), EventLogEntryType.Error);
            }
        }
    }
}
