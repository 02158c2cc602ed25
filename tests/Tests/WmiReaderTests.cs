/*
 * Checks the WMI reader and SystemInfo against instance data written by Wmi.Use, which points the
 * process-wide WMI_DATA variable at a fresh file for each test. The reader's getters return
 * whether a value was found and, in these cases, fill their ref argument only when one is.
 * SystemInfo is expected to use the active wireless instance, enabled adapters' addresses and the
 * battery level. When nothing is there it falls back to -1, empty text or an empty list.
 */
using System;
using System.Collections.Generic;
using RENTADEX.Utility;
using Xunit;

/// <summary>
/// WMI_DATA and BATTERY_LIFE_PERCENT are process-wide, so these tests share a collection and run
/// one at a time.
/// </summary>
[Collection("WMI")]
public class WmiReaderTests
{
    [Fact]
    public void SerialNumberAndModelComeFromTheFirstInstance()
    {
        // The spaces around the serial number are expected to be trimmed.
        Wmi.Use("<Instance Class='Win32_BIOS'><Property Name='SerialNumber'> SN-1 </Property></Instance>"
              + "<Instance Class='Win32_ComputerSystem'><Property Name='Model'>PC 9</Property></Instance>");
        CWMIDotNet_DotNet wmi = new CWMIDotNet_DotNet();
        string serial = "", model = "";

        Assert.True(wmi.getWin32_BIOS__SerialNumber(ref serial));
        Assert.True(wmi.getWin32_ComputerSystem__Model(ref model));
        Assert.Equal("SN-1", serial);
        Assert.Equal("PC 9", model);
    }

    [Fact]
    public void AClassWithNoInstanceGivesFalseAndKeepsTheValue()
    {
        // A Win32_BIOS instance exists but lacks SerialNumber, which also gives false.
        Wmi.Use("<Instance Class='Win32_BIOS'><Property Name='Version'>1</Property></Instance>");
        CWMIDotNet_DotNet wmi = new CWMIDotNet_DotNet();
        string serial = "old", model = "old";

        Assert.False(wmi.getWin32_ComputerSystem__Model(ref model));
        Assert.False(wmi.getWin32_BIOS__SerialNumber(ref serial));
        Assert.Equal("old", model);
        Assert.Equal("old", serial);
    }

    [Fact]
    public void SystemInfoReadsTheActiveRadioTheAddressesAndTheBattery()
    {
        Wmi.Use("<Instance Class='MSNdis_80211_ReceivedSignalStrength' Namespace='root\\wmi'><Property Name='Active' Type='boolean'>false</Property><Property Name='Ndis80211ReceivedSignalStrength' Type='sint32'>-30</Property></Instance>"
              + "<Instance Class='MSNdis_80211_ReceivedSignalStrength' Namespace='root\\wmi'><Property Name='Active' Type='boolean'>true</Property><Property Name='Ndis80211ReceivedSignalStrength' Type='sint32'>-65</Property></Instance>"
              + "<Instance Class='MSNdis_80211_ServiceSetIdentifier' Namespace='root\\wmi'><Property Name='Active' Type='boolean'>true</Property><Property Name='Ndis80211SsId' Type='uint8[]'><Item>4</Item><Item>76</Item><Item>65</Item><Item>66</Item></Property></Instance>"
              + "<Instance Class='WiFi_AdapterAssociationInfo'><Property Name='OpMode' Type='uint32'>2</Property></Instance>"
              + "<Instance Class='Win32_NetworkAdapterConfiguration'><Property Name='IPEnabled' Type='boolean'>false</Property><Property Name='IPAddress' Type='string[]'><Item>10.9.9.9</Item></Property></Instance>"
              + "<Instance Class='Win32_NetworkAdapterConfiguration'><Property Name='IPEnabled' Type='boolean'>true</Property><Property Name='IPAddress' Type='string[]'><Item>192.168.1.5</Item><Item>0.0.0.0</Item><Item>fe80::1</Item></Property></Instance>");
        Environment.SetEnvironmentVariable("BATTERY_LIFE_PERCENT", "45.6");

        // Only the active instance counts, and its -65 comes back as 65.
        Assert.Equal(65m, SystemInfo.WirelessNetworkSignalStrength);
        Assert.Equal("LAB", SystemInfo.WirelessNetworkSSID);
        Assert.Equal("2", SystemInfo.WirelessNetworkMode);
        Assert.Equal(new List<string> { "192.168.1.5", "fe80::1" }, SystemInfo.IP_Addresses);
        // The addresses are joined with a comma and a space.
        Assert.Equal("192.168.1.5, fe80::1", SystemInfo.IP_Addresses_String);
        // 45.6 is expected to round to 46.
        Assert.Equal(46m, SystemInfo.BatteryStrength);
    }

    [Fact]
    public void SystemInfoGivesItsFailureValuesWithoutARadio()
    {
        Wmi.Use("");

        Assert.Equal(-1m, SystemInfo.WirelessNetworkSignalStrength);
        Assert.Equal("", SystemInfo.WirelessNetworkSSID);
        Assert.Equal("", SystemInfo.WirelessNetworkMode);
        Assert.Empty(SystemInfo.IP_Addresses);
    }
}
