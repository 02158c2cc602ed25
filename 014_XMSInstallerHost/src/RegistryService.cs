/*
 * Implements the registry operations of the WCF contract, logging its inputs and errors to the
 * Application event log. GetValue and SetValue split a path such as HKLM\Software\App\Name into a
 * root, a subkey path and a value name, map the root to LocalMachine or CurrentUser, then read or
 * write that value. DeleteRegistry removes a subkey under LocalMachine only. GetValue and
 * DeleteRegistry swallow errors and return null or false, while SetValue logs and rethrows.
 */
using System;
using Microsoft.Win32;
using System.Diagnostics;

namespace XMSInstallerHost
{
    public class RegistryService : IRegistryService
    {
        // Implements the DeleteRegistry method defined in IRegistryService.
        public bool DeleteRegistry(string key)
        {
            EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") + "DeleteRegistry:Key  " + key, EventLogEntryType.Information);
            try
            {
                // The key is opened read-only just to test that it exists; a missing key gives
                // null and falls through to the false result.
                RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(key);
                if (registryKey != null)
                {
                    EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") + "Registry deleted. " + key, EventLogEntryType.Information);
                    // The handle is closed before deleting. DeleteSubKey throws for a key that
                    // still has subkeys, and that is logged and gives false.
                    registryKey.Close();
                    Registry.LocalMachine.DeleteSubKey(key);
                    return true;
                }
            }

            catch (Exception e)
            {
                EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM /dd/yyyy hh:mm:ss.fff tt") + e.ToString(), EventLogEntryType.Error);
            }
            // Reached when the key does not exist or any step threw.
            return false;
        }

        // Implements the GetValue method defined in IRegistryService.
        public object GetValue(String registryKeyName)
        {
            object registryValue = null;
            try
            {
                EventLog.WriteEntry(Program.eventLogSource, "GetValue() Key: " + registryKeyName, EventLogEntryType.Information);
                // assumption: last part of the key is the "valueName"
                RegistryKey key = null;
                //Get Last index of frist string and last index of last string.
                var rootKeyName = registryKeyName.Substring(0, registryKeyName.IndexOf('\\')).ToLower();
                // For HKLM\Software\App\Name, rootKeyName is hklm, subKeyStr is first
                // Software\App\Name and then cut back to Software\App, and valueStr is Name.
                var subKeyStr = registryKeyName.Substring(registryKeyName.IndexOf('\\') + 1);
                var valueStr = registryKeyName.Substring(registryKeyName.LastIndexOf('\\') + 1);
                // The path needs at least two backslashes: with HKLM\Name the rest, Name, has
                // none, LastIndexOf gives -1, Substring throws, and the catch returns null.
                subKeyStr = subKeyStr.Substring(0, subKeyStr.LastIndexOf('\\'));

                // ToLower makes the root match case-insensitive. The long spellings log their own
                // name and then jump with goto to the case that opens the key.
                switch (rootKeyName)
                {
                    case "localmachine":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "localmachine", EventLogEntryType.Information);
                            goto case "hklm";
                        }
                    case "hkey_local_machine":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hkey_local_machine", EventLogEntryType.Information);
                            goto case "hklm";
                        }
                    case "hklm":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hklm", EventLogEntryType.Information);
                            // Opened read-only, since only a read follows.
                            key = Registry.LocalMachine.OpenSubKey(subKeyStr);
                            break;
                        }
                    case "currentuser":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "currentuser", EventLogEntryType.Information);
                            goto case "hklu";
                        }
                    case "hkey_currentuser":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hkey_currentuser", EventLogEntryType.Information);
                            goto case "hklu";
                        }
                    case "hkey_current_user":
                    case "hkcu":
                    // The hkey_current_user, hkcu and hklu spellings write no log entry here; only
                    // currentuser and hkey_currentuser log one on the way in.
                    case "hklu":
                        {
                            key = Registry.CurrentUser.OpenSubKey(subKeyStr);
                            break;
                        }
                    default:
                        {
                            // Any other root leaves key null, so the method returns null without
                            // reading.
                            EventLog.WriteEntry(Program.eventLogSource, "default", EventLogEntryType.Information);
                            break;
                        }
                }

                if (key != null)
                {
                    // The null default makes a missing value return null, the same result as a
                    // missing key or an unknown root.
                    registryValue = key.GetValue(valueStr, null);
                    key.Close();
                }
                return registryValue;
            }
            catch (Exception e)
            {
                EventLog.WriteEntry(Program.eventLogSource, DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") + e.ToString(), EventLogEntryType.Error);
                // This is null unless the failure came after the read, for example in Close.
                return registryValue;
            }
        }

        // Implements the SetValue method defined in IRegistryService.
        public void SetValue(String registryKeyName, Object value, RegistryValueKind registryValueKind = RegistryValueKind.String)
        {
            try
            {
                EventLog.WriteEntry(Program.eventLogSource, "SetValue() Key: " + registryKeyName, EventLogEntryType.Information);
                // assumption: last part of the key is the "valueName"
                RegistryKey key = null;

                var rootKeyName = registryKeyName.Substring(0, registryKeyName.IndexOf('\\')).ToLower();
                var subKeyStr = registryKeyName.Substring(registryKeyName.IndexOf('\\') + 1);
                var valueStr = registryKeyName.Substring(registryKeyName.LastIndexOf('\\') + 1);
                // Same split and same two-backslash rule as GetValue, but here a malformed path
                // throws and reaches the caller.
                subKeyStr = subKeyStr.Substring(0, subKeyStr.LastIndexOf('\\'));

                switch (rootKeyName)
                {
                    case "localmachine":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "localmachine", EventLogEntryType.Information);
                            goto case "hklm";
                        }
                    case "hkey_local_machine":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hkey_local_machine", EventLogEntryType.Information);
                            goto case "hklm";
                        }
                    case "hklm":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hklm", EventLogEntryType.Information);
                            // Opened writable because a write follows.
                            key = Registry.LocalMachine.OpenSubKey(subKeyStr, true);
                            if (key == null)
                            {
                                // CreateSubKey also creates missing parent keys; its handle is
                                // closed and the key reopened writable, so the new key and an
                                // existing one end up on the same path.
                                Registry.LocalMachine.CreateSubKey(subKeyStr).Close();
                                key = Registry.LocalMachine.OpenSubKey(subKeyStr, true);
                            }
                            break;
                        }
                    case "currentuser":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "currentuser", EventLogEntryType.Information);
                            goto case "hklu";
                        }
                    case "hkey_currentuser":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hkey_currentuser", EventLogEntryType.Information);
                            goto case "hklu";
                        }
                    case "hkey_current_user":
                    case "hkcu":
                    case "hklu":
                        {
                            EventLog.WriteEntry(Program.eventLogSource, "hklu", EventLogEntryType.Information);
                            // Same open-or-create steps as the LocalMachine case, under
                            // CurrentUser.
                            key = Registry.CurrentUser.OpenSubKey(subKeyStr, true);
                            if (key == null)
                            {
                                Registry.CurrentUser.CreateSubKey(subKeyStr).Close();
                                key = Registry.CurrentUser.OpenSubKey(subKeyStr, true);
                            }
                            break;
                        }
                    default:
                        {
                            // An unknown root leaves key null, so nothing is written and no error
                            // is raised.
                            EventLog.WriteEntry(Program.eventLogSource, "default", EventLogEntryType.Information);
                            break;
                        }
                }

                if (key != null)
                {
                    // registryValueKind defaults to String; a value that does not fit the given
                    // kind makes SetValue throw, which the catch logs and rethrows.
                    key.SetValue(valueStr, value, registryValueKind);
                    key.Close();
                }
            }
            catch (Exception e)
            {
                EventLog.WriteEntry(Program.eventLogSource, e.ToString(), EventLogEntryType.Error);
                // Unlike the other two methods, failures are rethrown here, so the caller sees the
                // failure instead of a silent no-op.
                throw;
            }
        }
    }
}
