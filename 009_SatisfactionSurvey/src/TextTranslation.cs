/*
 * Looks up user-facing strings in an XML translation file for a language chosen from the Windows
 * registry. getTranslationLanguage reads a registry subkey path and a value name from the
 * GeneralData section of the configuration. It then reads that value under HKEY_LOCAL_MACHINE
 * through registryRead and maps it through ParseConfigFile.getLanguage to the name used in the
 * translation file. getTranslatedText takes a document loaded by getTranslationFile together with
 * that language, and falls back to a supplied default when no translation node is found.
 */
using System;
using System.Linq;
using System.Xml;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Security.AccessControl;
using System.Security.Principal;


namespace SatisfactionSurvey
{
    class TextTranslation
    {
        /// <summary>
        /// Get the xml translation file
        /// </summary>
        public bool getTranslationFile(out XmlDocument xmlTranslationFile)
        {
            Program.LogMessageToFile("[TextTranslation::getTranslationFile()] Method started");
            // The out document is created before loading, so it is non-null even when false is
            // returned.
            xmlTranslationFile = new XmlDocument();
            try
            {
                // The relative path resolves against the current directory; any load or parse
                // error yields false.
                xmlTranslationFile.Load(@"..\..\Data\SatisfactionSurveyTranslation.xml");
            }
            catch (Exception e)
            {
                Program.LogMessageToFile("[TextTranslation::getTranslationFile()] Cannot get the translation file. Exception: " + e.Message);
                return false;
            }
            return true;
        }


        /// <summary>
        /// Reads the language from the registry
        /// </summary>
        public bool getTranslationLanguage(out string strLanguage)
        {
            Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Method started");
            strLanguage = "";

            // extract language from registry key for the translation file
            try
            {
                string strRegistrySubKey = "", strRegistryKeyName = "", strRegistryLanguage = "";
                ParseConfigFile parseFile = new ParseConfigFile();

                // The && short-circuits, so when the subkey is missing the key name is never read.
                // Both must be non-empty, since getGeneralData rejects empty values.
                bool bgetGeneralData = parseFile.getGeneralData("LanguageRegistrySubKey", out strRegistrySubKey) && parseFile.getGeneralData("LanguageRegistryKeyName", out strRegistryKeyName);
                if (bgetGeneralData)
                {
                    try
                    {
                        // registryRead returns null instead of throwing when the subkey or value
                        // is missing. A null name then builds [@name=''] in getLanguage, which
                        // finds no mapping and reports the language as unsupported.
                        strRegistryLanguage = registryRead(strRegistrySubKey, strRegistryKeyName);
                        if (!parseFile.getLanguage(strRegistryLanguage, out strLanguage))
                        {
                            Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Language from registry is not supported");
                            return false;
                        }
                        Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Language is " + strLanguage);
                    }

                    catch (Exception e)
                    {
                        Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Cannot get the Clip language from registry key. Error: " + e.Message);
                        return false;
                    }
                }
                else
                {
                    Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Cannot get the Clip language from configuration file");
                    return false;
                }
            }
            catch (Exception e)
            {
                // Reached by exceptions outside the registry step, such as those from the
                // configuration reads; strLanguage stays empty.
                Program.LogMessageToFile("[TextTranslation::getTranslationLanguage()] Error in method getTranslationLanguage. Exception: " + e.Message
                    + " Application will be closed.");
                return false;
            }
            return true;
        }


 
        /// <summary>
        /// Get the translation for a specified node from xml translation file
        /// </summary>
        public bool getTranslationData(XmlDocument xmlTranslationFile, string strNode, out string strValue)
        {
            Program.LogMessageToFile("[TextTranslation::getTranslationData()] Method started");
            strValue = "";
            if (xmlTranslationFile.HasChildNodes)
            {
                // The first matching node in document order supplies the text.
                XmlNode nodeTranslationFile = xmlTranslationFile.SelectSingleNode(strNode);

                if (nodeTranslationFile != null)
                {
                    // Only the value attribute holds the text. A missing node yields false, so
                    // getTranslatedText can substitute its default.
                    strValue = nodeTranslationFile.Attributes["value"].Value;
                    return true;
                }
                return false;
            }
            return false;
        }


        /// <summary>
        /// get the translated text from XML
        /// </summary>
        public string getTranslatedText(XmlDocument xmlTranslationFile, string strLanguage, string strTagString, string strDefault, out string strTranslate)
        {
            Program.LogMessageToFile("[TextTranslation::getTranslatedText()] Method started");
           // Builds a path such as //English//Title for language English and tag Title, which
           // matches the tag at any depth under any element named after the language.
           if (!getTranslationData(xmlTranslationFile, "//" + strLanguage + "//" + strTagString, out strTranslate))
           {
               // Falls back to the caller's default, so the result is null only when strDefault is
               // null.
               strTranslate = strDefault;
           }

           // The same string is both returned and placed in the out parameter.
           return strTranslate;
        }


        /// <summary>
        /// get the language from registry
        /// </summary>
        public string registryRead(string subKey, string KeyName)
        {
            Program.LogMessageToFile("[TextTranslation::registryRead()] Method started");

            try
            {
                RegistrySecurity rs = new RegistrySecurity();

                string username = Environment.UserDomainName + "\\" + Environment.UserName;
                Program.LogMessageToFile("[TextTranslation::registryRead()]the user is " + username);

                rs.AddAccessRule(new RegistryAccessRule(username, RegistryRights.QueryValues | RegistryRights.EnumerateSubKeys | RegistryRights.Notify | RegistryRights.Delete | RegistryRights.ReadPermissions, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow));
            }
            catch (Exception e)
            {
                Program.LogMessageToFile("[TextTranslation::registryRead()] Cannot update the access rights to registry key. Excpetion: " + e.Message);
            }


            try
            {
                // Opens the key under HKEY_LOCAL_MACHINE; OpenSubKey with one argument opens it
                // read-only and returns null when the path does not exist.
                RegistryKey rk = Registry.LocalMachine;
                RegistryKey sk1 = rk.OpenSubKey(subKey);

                if (sk1 == null)
                {
                    Program.LogMessageToFile("[TextTranslation::registryRead()]Language registry key is null");
                    return null;
                }

                // If the RegistryKey exists, I get its value
                // or null is returned.
                try
                {
                    // The value name is upper-cased, and registry value names are not
                    // case-sensitive. A missing value gives null, and a non-string value makes the
                    // cast throw, which the catch below turns into null.
                    return (string)sk1.GetValue(KeyName.ToUpper());
                }
                catch (Exception e)
                {
                    Program.LogMessageToFile("[TextTranslation::registryRead()] The registry key value for " + KeyName + " is null. Exception: " + e.Message);
                    return null;
                }
                finally
                {
                    // Runs after the return value is computed, so the key handle is closed on both
                    // the value path and the error path.
                    sk1.Close();
                }
             }
            catch (Exception e)
            {
                Program.LogMessageToFile("[TextTranslation::registryRead()] Exception during the opening of the registry key: " + e.Message);
               return null;
            }
 
        }



    }
}
