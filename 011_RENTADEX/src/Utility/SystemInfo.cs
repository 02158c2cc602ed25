/*
 * Reports the local machine's wireless signal strength, SSID and operating mode, its battery
 * charge and its IP addresses, mostly through WMI queries. The wireless properties take the first
 * usable result across adapters and skip entries that fail to read. When none works, they fall
 * back to -1 or an empty string. The IP properties have no exception handling, and
 * IP_Addresses_String re-runs the IP_Addresses query on each read.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Windows.Forms;

namespace RENTADEX.Utility
{
    public static class SystemInfo
    {
        public static decimal WirelessNetworkSignalStrength
        {
            get
            {
                ObjectQuery wifiQuery = new ObjectQuery("SELECT * FROM MSNdis_80211_ReceivedSignalStrength Where active=true");
                ManagementScope scope = new ManagementScope("root\\wmi");

                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, wifiQuery);
                ManagementObjectCollection wifiResults = searcher.Get();

                decimal diCurrentSignalStrength = 0;

                try
                {
                    foreach (ManagementObject info in wifiResults)
                    {
                        try
                        {
                            // The reading is negated, so -55 becomes 55, and it is returned only
                            // if the result is positive. A parse failure or a non-negative reading
                            // moves on to the next adapter, and -1 means no adapter gave a usable
                            // reading.
                            diCurrentSignalStrength = -1 * decimal.Parse(info["Ndis80211ReceivedSignalStrength"].ToString());
                        }
                        catch
                        {
                        }

                        if (diCurrentSignalStrength > 0) return diCurrentSignalStrength;
                    }
                }
                catch { }

                return -1;
            }
        }

        public static string WirelessNetworkSSID
        {
            get
            {
                ObjectQuery wifiQuery = new ObjectQuery("SELECT * FROM MSNdis_80211_ServiceSetIdentifier Where active=true");
                ManagementScope scope = new ManagementScope("root\\wmi");

                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, wifiQuery);
                ManagementObjectCollection wifiResults = searcher.Get();

                string sCurrentSSID = string.Empty;
                try
                {
                    foreach (ManagementObject info in wifiResults)
                    {
                        try
                        {
                            // The SSID arrives as a byte array, and StringHelper.GetString strips
                            // its control and zero bytes. A null or non-array value fails the
                            // cast, and the next adapter is tried.
                            sCurrentSSID = StringHelper.GetString((byte[])info["Ndis80211SsId"]);
                            break;
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }

                return sCurrentSSID;
            }
        }

        public static string WirelessNetworkMode
        {
            get
            {
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(
                                                            "root\\CIMV2",
                                                            "SELECT * FROM WiFi_AdapterAssociationInfo");

                string diOpMode = string.Empty;

                try
                {
                    foreach (ManagementObject queryObj in searcher.Get())
                    {
                        try
                        {
                            // A null OpMode makes ToString throw, which is caught so the next
                            // association entry is tried; the first entry that converts is
                            // returned.
                            diOpMode = queryObj["OpMode"].ToString();
                            break;
                        }
                        catch
                        {
                        }
                    }
                }
                catch { }

                return diOpMode;
            }
        }

        public static decimal BatteryStrength
        {
            get
            {
                // BatteryLifePercent is a fraction between 0 and 1. It is scaled to a percentage
                // and rounded with Math.Round's default round-to-even rule, so 0.625 becomes 62.5
                // and then 62.
                return Math.Round(Convert.ToDecimal(SystemInformation.PowerStatus.BatteryLifePercent) * 100);
            }
        }

        public static List<string> IP_Addresses
        {
            get
            {
                List<string> l = new List<string>();

                ManagementObjectSearcher searcher = new ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = 'TRUE'");

                foreach (ManagementObject objMO in searcher.Get())
                {
                    foreach (string strIpAddress in (string[])objMO["IPAddress"])
                    {
                        if (strIpAddress != "0.0.0.0") l.Add(strIpAddress);
                    }
                }

                return l;
            }
        }

        public static string IP_Addresses_String
        {
            get
            {
                string s = string.Empty;

                foreach (string strIpAddress in IP_Addresses)
                {
                    if (s.Length > 0) s += ", ";
                    s += strIpAddress;
                }

                return s;
            }
        }
    }
}
