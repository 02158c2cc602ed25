using System;
using Microsoft.Win32;
using System.ServiceModel;

namespace XMSInstallerHost
{
    [ServiceContract(Namespace = "XMSInstallerHost")]
    public interface IRegistryService
    {
        // Gets value of the registryKeyName parameter.
        [OperationContract]
        object GetValue(String registryKeyName);

        // Sets reg key value.
        [OperationContract]
        void SetValue(String registryKeyName, Object value, RegistryValueKind registryValueKind = RegistryValueKind.String);

        // Deletes the reg key from the location provided by the key parameter.
        [OperationContract]
        bool DeleteRegistry(string key);
    }
}
