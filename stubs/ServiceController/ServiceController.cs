// Stand-in for a Windows service's status (System.ServiceProcess.ServiceController), which Mono
// leaves unimplemented. The status of service <name> is the SERVICE_STATUS_<name> environment
// variable, Running or Stopped; a service with no such variable is Running.
using System;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        Running = 4
    }

    public class ServiceController : IDisposable
    {
        private readonly string m_strName;

        public ServiceController(string name)
        {
            m_strName = name;
        }

        public ServiceControllerStatus Status
        {
            get
            {
                string strStatus = Environment.GetEnvironmentVariable("SERVICE_STATUS_" + m_strName);
                return string.IsNullOrEmpty(strStatus) ? ServiceControllerStatus.Running : (ServiceControllerStatus)Enum.Parse(typeof(ServiceControllerStatus), strStatus, true);
            }
        }

        public void Dispose()
        {
        }
    }
}
