/*
 * Reads and writes a single registry value named by one backslash-separated path. The first
 * segment picks the hive, the last segment names the value, and everything in between is the
 * subkey path. Both methods swallow every exception. GetValue returns null and SetValue does
 * nothing when the path is malformed, the hive alias is unknown, the key is missing on a read, or
 * any registry call throws. SetValue creates a missing subkey before writing.
 */
using System;
using Microsoft.Win32;


namespace RENTADEX.Utility
{
    public static class RegistryHelper
    {
        public static object GetValue(string registryKeyName)
        {
            object oReturnValue = null;

            try
            {
                RegistryKey rk = null;

                // For "HKLM\Software\App\Timeout" this gives hive "hklm", value name "Timeout" and
                // subkey "Software\App". The path needs at least two backslashes: with none or
                // only one, a Substring call gets length -1 and throws into the empty catch.
                string baseDirectory = registryKeyName.Substring(0, registryKeyName.IndexOf('\\'))
                                            .ToLower();

                string subDirectory = "";
                string keyName = "";

                keyName = registryKeyName.Substring(registryKeyName.LastIndexOf('\\') + 1);

                subDirectory = registryKeyName.Substring(registryKeyName.IndexOf('\\') + 1);

                subDirectory = subDirectory.Substring(0, subDirectory.LastIndexOf('\\'));

                // The alias is matched case-insensitively because it was lowered above; an alias
                // not listed leaves rk null.
                switch (baseDirectory)
                {
                    case "currentuser":
                    case "hkey_currentuser":
                    case "hkey_current_user":
                    case "hkcu":
                    case "hklu":
                        rk = Registry.CurrentUser.OpenSubKey(subDirectory);
                        break;
                    case "localmachine":
                    case "hkey_local_machine":
                    case "hklm":
                        rk = Registry.LocalMachine.OpenSubKey(subDirectory);
                        break;
                }

                if (rk != null)
                {
                    // Returns null when the value does not exist under the opened key.
                    oReturnValue = rk.GetValue(keyName, null);
                    rk.Close();
                }
            }
            catch
            {
            }

            return oReturnValue;
        }


        public static void SetValue(string registryKeyName, object value)
        {
            try
            {
                RegistryKey rk = null;

                string baseDirectory = registryKeyName.Substring(0, registryKeyName.IndexOf('\\'))
                                            .ToLower();

                string subDirectory = "";
                string keyName = "";

                keyName = registryKeyName.Substring(registryKeyName.LastIndexOf('\\') + 1);

                subDirectory = registryKeyName.Substring(registryKeyName.IndexOf('\\') + 1);

                subDirectory = subDirectory.Substring(0, subDirectory.LastIndexOf('\\'));

                switch (baseDirectory)
                {
                    case "currentuser":
                    case "hkey_currentuser":
                    case "hkey_current_user":
                    case "hkcu":
                    case "hklu":
                        rk = Registry.CurrentUser.OpenSubKey(subDirectory, true);

                        // OpenSubKey returns null for a missing key, so the key is created,
                        // closed, and opened again for writing.
                        if (rk == null)
                        {
                            Registry.CurrentUser.CreateSubKey(subDirectory).Close();
                            rk = Registry.CurrentUser.OpenSubKey(subDirectory, true);
                        }
                        break;

                    case "localmachine":
                    case "hkey_local_machine":
                    case "hklm":
                        rk = Registry.LocalMachine.OpenSubKey(subDirectory, true);

                        if (rk == null)
                        {
                            Registry.LocalMachine.CreateSubKey(subDirectory).Close();
                            rk = Registry.LocalMachine.OpenSubKey(subDirectory, true);
                        }
                        break;
                }

                if (rk != null)
                {
                    // The registry data type is inferred from the runtime type of value. A null
                    // value throws and is swallowed like any other failure.
                    rk.SetValue(keyName, value);
                    rk.Close();
                }
            }
            catch
            {
            }
        }
    }
}
