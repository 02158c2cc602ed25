/*
 * Decides whether to take a new snapshot of the Clip configuration, uploads it and keeps an
 * encrypted local copy called the LCF. Backup first loads the previous LCF unless in derived mode.
 * It then skips the work when the last save is recent and the installed Clip version is no newer,
 * using lastSaveOlderThan and isClipVersionNewerThanLcf, which parses versions through
 * GetComparableVersion. Otherwise it collects the current configuration, stamps its file version
 * and upload time, serializes it, posts it to the configured server and writes the encrypted XML
 * to the LCF path or, after a failed upload, to a separate failure file. Derived mode skips the
 * loading, the skip test and the upload, and always writes the LCF.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml;
using ClipCfgMan.Properties;
using System.IO;

namespace ClipCfgMan
{
    class ClipCfgManBackup
    {
        /// <summary>
        /// Returns true when nothing needed doing or the snapshot was written, and false when
        /// collection, serialization or the encrypted write fails; a failed upload alone still
        /// returns true once the failure file is written.
        /// </summary>
        public static bool Backup(bool derivedMode)
        {
            Trace.WriteLine("Begin Backup");

            string uploadServerLocation = Settings.Default.RemoteServerUrl;
            Trace.WriteLine(string.Format("Backup server location is: {0}", uploadServerLocation));

            // Stays empty in derived mode and when no readable LCF exists; an empty ClipVersion
            // later fails the four-segment check in isClipVersionNewerThanLcf, which counts as a
            // reason to save.
            ClipConfiguration lcf = new ClipConfiguration();
            if (false == derivedMode)
            {
                if (System.IO.File.Exists(Constants.lcfFilePath))
                {
                    Trace.WriteLine("LCF found. Loading content...");
                    string decryptedLcf = "";
                    // The LCF is normally encrypted. A decrypt failure falls back to reading it as
                    // plain text, and if that read also fails, decryptedLcf stays empty and is
                    // handed to FromXML as it is.
                    try
                    {
                        decryptedLcf = FileCrypt.Decrypt(Constants.lcfFilePath);
                    }
                    catch (Exception)
                    {
                        Trace.WriteLine("WARNING: failed to decrypt LCF. Trying to load it as unencrypted file...");
                        try
                        {
                            decryptedLcf = File.ReadAllText(Constants.lcfFilePath);
                        }
                        catch (Exception)
                        {
                            
                        }
                    }
                    
                    // An unparsable LCF is deleted, so lastSaveOlderThan, called further down,
                    // finds no file and asks for a fresh save whenever maxDaysBetweenSaves is
                    // non-zero.
                    if (false == lcf.FromXML(decryptedLcf))
                    {
                        Trace.WriteLine("WARNING: failed to load the existing LCF file. Ignored as not existing");
                        try
                        {
                            File.Delete(Constants.lcfFilePath);
                        }
                        catch (Exception e)
                        {
                            Trace.WriteLine("ERROR: failed to delete the existing LCF file. Exception: " + e.Message);
                        }
                        lcf = new ClipConfiguration();
                    }
                    else
                    {
                        Trace.WriteLine("LCF content loaded.");
                    }
                }
                else
                {
                    Trace.WriteLine("No LCF found.");
                }
            }
            
            string ClipInstallMethod, ClipInstallDate, ClipInstallShieldVersion, ClipInstallLanguage, ClipInstallCountry;
            if (false == derivedMode)
            {
                Trace.WriteLine("Reading Clip version");
                string currentClipVersion = ReadClipConfiguration.readClipVersion(out ClipInstallMethod, out ClipInstallDate, out ClipInstallShieldVersion, out ClipInstallLanguage, out ClipInstallCountry);
                int maxDaysBetweenSaves = Settings.Default.maxDaysBetweenSaves;

                if (false == lastSaveOlderThan(maxDaysBetweenSaves)
                    && false == isClipVersionNewerThanLcf(currentClipVersion, lcf.ClipVersion))
                {
                    Trace.WriteLine(string.Format("Nothing to do, CC ({0}) is not newer than LCF({1}))", currentClipVersion, lcf.ClipVersion));
                    return true;
                }                
            }

            Trace.WriteLine("Collecting CC");
            ClipConfiguration cconfig = ReadClipConfiguration.readClipConfiguration(derivedMode);
            // A null result aborts before anything is uploaded or written, so the existing LCF is
            // left as it was.
            if (cconfig == null)
            {
                Trace.WriteLine("Unable to read Clip Configuration, aborting");
                return false;
            }
            // set CC file version
            cconfig.version = Constants.ccFileVersion;
			// Both stamps must be set before ToXml runs, because it writes them as attributes of
			// the root element.
			cconfig.uploadDateTimeUTC = DateTime.UtcNow;
            bool lcfModeSendOk = true;
            XmlDocument xmlCConfig = cconfig.ToXml();
            if(xmlCConfig == null)
            {
                Trace.WriteLine("ERROR creating CC xml file");
                return false;
            }
            if (false == derivedMode)
            {
                Trace.WriteLine("Submitting configuration for platform " + cconfig.SerialNumber);

                // The whole serialized document is posted to the server named by the
                // RemoteServerUrl setting; the returned flag only decides where the local copy is
                // written.
                lcfModeSendOk = RemoteBackup.sendRequest(uploadServerLocation, XmlHelper.xmlToString(xmlCConfig));
                if (false == lcfModeSendOk)
                {
                    Trace.WriteLine("WARNING: configuration not committed.");
                }
            }

            // After a failed upload the snapshot goes to the LCF path plus '.FAILED.xml'. The real
            // LCF keeps its old content and write time, so the next run's age and version tests
            // still compare against the last successful save.
            string lcfFilePathToSave = Constants.lcfFilePath;
            if (false == derivedMode && false == lcfModeSendOk)
            {
                Trace.WriteLine("Saving LCF - failure troubleshooting");
                lcfFilePathToSave = Constants.lcfFilePath + ".FAILED.xml";
            }
            else if (derivedMode)
            {
                Trace.WriteLine("Saving LCF - derived mode");
            }
            else
            {
                Trace.WriteLine("Saving LCF - successful send");
            }

            try
            {
                // The OuterXml of the reparsed document is what gets encrypted; any exception from
                // encrypting or writing makes Backup return false.
                FileCrypt.Encrypt(xmlCConfig.OuterXml, lcfFilePathToSave);
            }
            catch (Exception exception)
            {
                Trace.WriteLine("Error saving LCF: " + exception.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true when a save is due by age. Zero disables the age rule, a missing LCF counts
        /// as due, and otherwise the LCF's last write time in UTC is compared with now. Example:
        /// with daysCount 7, a file written 7.2 days ago gives 7.2 &gt;= 7, so true; one written
        /// 6.9 days ago gives false.
        /// </summary>
        private static bool lastSaveOlderThan(int daysCount)
        {
            if (0 == daysCount)
            {
                Trace.WriteLine("app.config maxDaysBetweenSaves is zero: feature is disabled");
                return false;
            }

            if (false == File.Exists(Constants.lcfFilePath))
            {
                Trace.WriteLine("app.config maxDaysBetweenSaves is non-zero and last save does not exist: need to create");
                return true;
            }

            DateTime lcfDateTime = File.GetLastWriteTimeUtc(Constants.lcfFilePath);
            DateTime currentDateTime = DateTime.UtcNow;
            double elapsedDays = (currentDateTime - lcfDateTime).TotalDays;
            string ageMessage = string.Format("app.config maxDaysBetweenSaves is {0} and last save is {1} days old", daysCount, elapsedDays);
            if (elapsedDays >= daysCount)
            {
                Trace.WriteLine(ageMessage + ": need to refresh");
                return true;
            }
            else
            {
                Trace.WriteLine(ageMessage + ": up to date");
                return false;
            }
        }

        private static bool isClipVersionNewerThanLcf(string CurrentClipVersion, string LcfClipVersion)
        {
            List<int> ccNumbers = GetComparableVersion(CurrentClipVersion);
            if(ccNumbers.Count != 4)
            {
                Trace.WriteLine("Bad version string read from CLIP: " + CurrentClipVersion);
                return false;
            }
            List<int> lcfNumbers = GetComparableVersion(LcfClipVersion);
            if (lcfNumbers.Count != 4)
            {
                // there is something wrong with LCF. Better save new CC
                Trace.WriteLine("Bad version string read from LCF: " + LcfClipVersion);
                return true;
            }

            for (int i = 0; i < ccNumbers.Count && i < lcfNumbers.Count; i++)
            {
                if (ccNumbers[i] > lcfNumbers[i])
                {
                    Trace.WriteLine(string.Format("Detected CC version <{0}> is greater than LCF version <{1}>", CurrentClipVersion, LcfClipVersion));
                    return true;
                }
                else if (ccNumbers[i] == lcfNumbers[i])
                {
                    continue;
                }
                else
                {
                    Trace.WriteLine(string.Format("Detected CC version <{0}> is lower than LCF version <{1}>", CurrentClipVersion, LcfClipVersion));
                    return false;
                }
            }
            return false;
        }

        /// <summary>
        /// Turns a version string into its dot-separated numbers. The string is trimmed, everything
        /// from the first space on is dropped, and each segment that is not an integer becomes 0.
        /// Example: '1.2.x.4 build' gives [1, 2, 0, 4], while '5.0' gives [5, 0], which the caller
        /// rejects for not having four parts. Null or empty input gives an empty list.
        /// </summary>
        private static List<int> GetComparableVersion(string version)
        {
            Trace.WriteLine("Begin GetComparableVersion");

            List<int> iNumbers = new List<int>();
            if (string.IsNullOrEmpty(version))
            {
                Trace.WriteLine("Bad version string: " + version);
                return iNumbers;
            }
            string[] strTokens = version.Trim().Split(' ');
            if(strTokens.Length == 0)
            {
                Trace.WriteLine("Bad version string: " + version);
                return iNumbers;
            }

            string numericalPart = strTokens[0];
            foreach (var segment in numericalPart.Split('.'))
            {
                int value = 0;
                if (false == int.TryParse(segment, out value))
                {
                    Trace.WriteLine("Bad segment in version string: " + version);
                    iNumbers.Add(0);
                }
                else
                {
                    iNumbers.Add(value);
                }
            }
            Trace.Write("version string <" + version + "> is parsed as ");
            foreach (int number in iNumbers)
            {
                Trace.Write(number + ".");
            }
            Trace.WriteLine("");
            return iNumbers;
        }
    }
}
