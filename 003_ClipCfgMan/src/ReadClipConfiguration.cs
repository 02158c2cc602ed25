/*
 * Gathers a snapshot of the local installation and machine into a ClipConfiguration object:
 * registry install data, BIOS and WMI machine identity, counts of trace files and diagnostic sheet
 * records, parameter file locations and proxy settings. readClipConfiguration is the entry point;
 * it runs readMandatoryData first and returns null when the version or serial number is missing,
 * unless told to ignore that, then fills the other sections in a fixed order. Most readers catch
 * their own exceptions and log through Trace, so a failing source leaves its part of the object
 * empty instead of aborting. Folder and file locations are resolved relative to the running
 * assembly's directory. Trace files are grouped by base name through the private TRpgTraceFileInfo
 * struct before being classified, and a separate group of helpers reads per-adapter IP, DNS and
 * WMI data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using System.Management;
using System.Net.NetworkInformation;
using System.Net;
using System.Net.Sockets;
using System.Data.Odbc;
using System.Xml;
using System.Text.RegularExpressions;



namespace ClipCfgMan
{
    /// <summary>
    /// Every method is static, and results pass through the ClipConfiguration argument rather than
    /// through fields; the only field is a constant.
    /// </summary>
    class ReadClipConfiguration
    {
        /// <summary>
        /// Marker searched for in trace file names; getBaseName cuts each name at its first
        /// occurrence, so text before it is the prefix and text from it onward is the base name.
        /// </summary>
        private const string s_strRPG_TRACE = "RPG_TRACE_";

        /// <summary>
        /// Main method of the Class.
        /// Invove all other methods to read configuration parameter and update the "ClipConfiguration" object
        /// </summary>
        /// <returns>
        /// the updated ClipConfiguration object
        /// return null if readMandatoryData failed while ignoreMandatoryData==false
        /// </returns>
        public static ClipConfiguration readClipConfiguration(bool ignoreMandatoryData)
        {
            Trace.WriteLine("Begin readClipConfiguration");
            ClipConfiguration cc = new ClipConfiguration();

            // Runs first so the method can stop before any file, database or process work; with
            // ignoreMandatoryData true the object is still filled even when the version or serial
            // number could not be read.
            bool bMandatoryDataRead = readMandatoryData(cc);

            if (!ignoreMandatoryData && !bMandatoryDataRead)
            {
                // when data is mandatory to make Clip work, stop process
                Trace.WriteLine("Reading of mandatory data is not successfull");
                // Null is the only signal the caller gets that mandatory data was missing; the
                // partly filled cc is dropped.
                return null;
            }

            string applicationFullPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
            String tempPath = Path.Combine( Path.GetDirectoryName(applicationFullPath), "..\\..\\..\\CLIP\\data\\user\\Logs");

            string ClipX84LogsFolderPath = Path.GetFullPath(tempPath);
            // Its bool result is not checked here; a missing folder makes Directory.GetFiles throw
            // inside the callee, which only logs and leaves rpgTraceFileCounts untouched.
            readRPGTraceFileCounts(ClipX84LogsFolderPath, cc);

            // Located the same way, under a different sibling folder; the batch is optional and
            // its absence is only logged.
            string listAppsBat = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(applicationFullPath), "..\\..\\..\\CLIP_X91\\Lib\\Tools\\LogsZipper\\listApps.bat"));

            if (File.Exists(listAppsBat))
            {
                try
                {
                    ProcessStartInfo startInfo = new ProcessStartInfo(listAppsBat);
                    startInfo.RedirectStandardError = true;
                    startInfo.RedirectStandardOutput = true;
                    startInfo.CreateNoWindow = true;
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    startInfo.UseShellExecute = false;

                    // The batch is run only for its side effects; its output is read and dropped
                    // so that it never blocks on a full pipe, and WaitForExit blocks until it ends.
                    Process p = Process.Start(startInfo);
                    p.BeginOutputReadLine();
                    p.BeginErrorReadLine();
                    p.WaitForExit();
                }
                catch (Exception e)
                {
                    Trace.WriteLine("Exception running '" + listAppsBat + "': '" + e.Message + "'");
                }
            }
            else
            {
                Trace.WriteLine("NOT FOUND: list apps batch '" + listAppsBat + "'");
            }



            // Access database of diagnostic sheets; readDiagSheetsCount returns false without
            // touching cc when this file is missing.
            string diagSheetMdbPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(applicationFullPath), "..\\..\\..\\CLIP\\Data\\User\\FicheDiagV2\\DiagnosticSheetRecords.mdb"));

            readDiagSheetsCount(diagSheetMdbPath, cc);

            // Each value is "fullPath" or "fullPath;mode" as built by
            // readParamFilesFromConfiguration, keyed by a logical name that is unique within the
            // dictionary.
            var paramFiles = readParamFilesFromConfiguration();
            foreach (KeyValuePair<string, string> p in paramFiles)
            {
                try
                {
                    // Splits the value back into path and optional mode, e.g. "D:\p\a.ini;RO"
                    // gives path "D:\p\a.ini" and mode "RO"; without a semicolon mode stays empty.
                    String[] vals = p.Value.Split(';');
                    string path = vals[0];
                    string mode = string.Empty;
                    if (1 < vals.Length)
                    {
                        mode = vals[1];
                    }
                    cc.ParamsFiles.Add(new ClipConfiguration.ParamsFile { logicalName = p.Key, path = path, mode = mode });
                }
                catch (Exception e)
                {
                    Trace.WriteLine("ERROR loading param file " + p.Value + ", exception: " + e.Message);
                }
            }

            // Fills cc.NetworkConfigurations from the current user's Internet Settings registry
            // key.
            readNetworkProxySettings(cc);

            return cc;
        }

        /// <summary>
        /// parses a CLIP X84 "rpg trace" log directory  based on file name conventions.
        /// Each file found with the substring "RPG_TRACE_" in it's name is either :
        /// - A "main" file: has base name RPG_TRACE_012 
        /// - A file with a named prefix: AAA_RPG_TRACE_012, grouped with the other files sharing the base name RPG_TRACE_012
        ///   
        /// For each group of files sharing a base name, this method increments one count keyed by
        /// the sent status, the link type and the info type of the main file.
        /// The "Total" count is set to the number of groups.
        /// 
        /// Returns true on success, false on error.
        /// </summary>
        private static bool readRPGTraceFileCounts(string ClipX84LogsFolderPath, ClipConfiguration cc)
        {
            try
            {
                // The wildcard also matches prefixed names such as AAA_RPG_TRACE_012; a missing
                // folder throws here and is caught below.
                var filePaths = Directory.GetFiles(ClipX84LogsFolderPath, "*RPG_TRACE_*");

                if (0 == filePaths.Length)
                {
                    // An empty folder counts as success and leaves rpgTraceFileCounts without even
                    // a Total entry.
                    return true ;
                }

                // create a dictionary of "TRpgTraceFileInfo" keyed by their respective BaseNames 
                var rpgTraceFiles = new Dictionary<string, TRpgTraceFileInfo>();
                foreach (var filePath in filePaths)
                {
                    string prefix = "";
                    // Files sharing the text from RPG_TRACE_ onward land under one key, e.g.
                    // RPG_TRACE_012 and AAA_RPG_TRACE_012 both give RPG_TRACE_012; the prefix out
                    // value is not used here.
                    string key = TRpgTraceFileInfo.getBaseName(filePath, ref prefix) ;  // The "key" for the dic item is the BaseName

                    if (!rpgTraceFiles.ContainsKey(key))
                    {
                        // The constructor adds this first file, so every group holds at least one
                        // sibling.
                        rpgTraceFiles.Add(key, new TRpgTraceFileInfo(filePath));
                    }
                    else
                    {
                        // TRpgTraceFileInfo is a struct, so the indexer returns a copy; addFile
                        // changes the string and flag fields of that copy, and the write-back
                        // below is what keeps them. Only the siblings dictionary, a shared
                        // reference, would be updated without it.
                        var existingInfo = rpgTraceFiles[key];
                        existingInfo.addFile(filePath);
                        rpgTraceFiles[key] = existingInfo;
                    }
                }

                // Total is the number of distinct base names, not of files: three files sharing
                // one base name count as 1.
                cc.rpgTraceFileCounts["Total"] = rpgTraceFiles.Count;

                // for each "main" file, count the its type AND the number of "siblings" 
                foreach (var fileInfo in rpgTraceFiles.Values)
                {
                    // Each group is classified once, passing exactly one key to
                    // incrementRpgTraceCount.
                    analyzeRPGTraceFile(fileInfo, cc);
                }
            }
            catch (Exception e)
            {
                // An exception escaping any group stops the remaining groups and returns false;
                // counts already made stay in cc.
                Trace.WriteLine(string.Format("Exception processing rpg trace files in '{0}': '{1}'", ClipX84LogsFolderPath, e.Message));
                return false;
            }
            return true;
        }

        // analyze the main file of an infoTrace 
        private static bool analyzeRPGTraceFile(TRpgTraceFileInfo fileInfo, ClipConfiguration cc)
        {
            // The main sent status is "Unsent" if we have siblings, "Sent" elsewhere
            string main_sent_status;
            string mainFileType;

            // Builds a key of the form Status_LinkType__InfoType. A single unprefixed file is an
            // orphan, a group with conflicting prefixes gets one fixed key without reading any
            // file, and otherwise the prefix is the link type. Example: RPG_TRACE_012 plus
            // AAA_RPG_TRACE_012 gives Unsent with type AAA, while AAA_RPG_TRACE_012 alone gives
            // Sent.
            if (fileInfo.isOrphan())
            {
                main_sent_status = "Orphan";
                // The trailing underscore is trimmed below, so orphans are counted as
                // Orphan_Unknown__ followed by the info type.
                mainFileType = "Unknown_";
            }
            else if (fileInfo.m_isAmbiguous)
            {
                // Returns before the XML step because addFile clears m_mainFile once a group turns
                // ambiguous.
                cc.incrementRpgTraceCount("Ambiguous_Ambiguous__Ambiguous");
                return true;
            }
            else{
                mainFileType = fileInfo.m_linkType;
                // The sibling count includes the main file itself, hence the test against 1.
                main_sent_status = (1 < fileInfo.getSiblingsCount()) ? "Unsent" : "Sent";
            }

            // The "TYPE" field of the main file tells us the type of "dossier" collected. 
            // BEWARE: this field is empty in the trace files containing the infomedic questionnaire

            string info_type; 
            XmlDocument mainFileDoc = new XmlDocument();
            try
            {
                // For a prefixed group this is the prefixed file, since addFile lets the first
                // prefixed file replace an unprefixed one as main file.
                mainFileDoc.Load(fileInfo.m_mainFile);
                try
                { 
                    // Takes the value of the namedvalue element named TYPE directly under the root
                    // set element; absence and empty text get distinct labels so they stay apart
                    // in the counts.
                    XmlNode node = mainFileDoc.SelectSingleNode("/set/namedvalue[@name='TYPE']/value");

                    if (node == null)
                    {
                        info_type = "Missing";
                    }
                        else
                        {
                            info_type = node.InnerText;
                            if (string.IsNullOrEmpty(info_type))
                            {
                                info_type = "Empty";
                        }
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteLine("Exception processing rpg trace file'" + fileInfo.m_mainFile + "': '" + e.Message + "'");
                    info_type = "XMLProcessException";
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("Exception loading rpg trace file '" + fileInfo.m_mainFile + "': '" + e.Message + "'");
                // A file that does not parse as XML is still counted, with InvalidXML as its info
                // type.
                info_type = "InvalidXML";
            }

            // Prefixes keep the underscore that separated them from RPG_TRACE_, e.g. "AAA_";
            // trimming gives "AAA", so the key reads Unsent_AAA__ followed by the type.
            mainFileType = mainFileType.Trim('_');
            cc.incrementRpgTraceCount(string.Format("{0}_{1}__{2}", main_sent_status, mainFileType, info_type));
            return true;
        }

        /// <summary>
        /// Fills diagSheetRecordsCounts through ODBC: one entry per distinct state value, plus
        /// unsent_MUX and unsent_FCK, all counts stored as text. Returns false when the file is
        /// missing or any query fails; entries added before a failure stay in cc.
        /// </summary>
        private static bool readDiagSheetsCount(string diagSheetMDBPath, ClipConfiguration cc)
        {
            if (!File.Exists(diagSheetMDBPath))
            {
                Trace.WriteLine("NOT FOUND: diagsheet mdb '" + diagSheetMDBPath + "'");
                return false;
            }

            OdbcConnection DatabaseConnection = new OdbcConnection();
            try
            {
                /// See this to install the driver https://support.microsoft.com/en-us/kb/239114
 
                DatabaseConnection.ConnectionString = "Driver={Microsoft Access Driver (*.mdb)};Mode=Read;DBQ=" + diagSheetMDBPath;
                DatabaseConnection.Open();

                // Grouping by state yields one row per distinct value, so each Add below gets its
                // own key; NULL and empty states are stored under the labels "NULL" and "EMPTY".
                OdbcCommand dbcmd = new OdbcCommand("SELECT state, count(*) FROM DiagnosticSheetRecords GROUP BY state ORDER BY state ASC;", DatabaseConnection);
                OdbcDataReader reader = dbcmd.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        string state = reader.IsDBNull(0) ? "NULL" : reader.GetString(0);
                        if (string.IsNullOrEmpty(state))
                        {
                            state = "EMPTY";
                        }
                        // count(*) is read as a 32-bit integer and turned into text to match the
                        // dictionary's string values.
                        string count = reader.IsDBNull(1) ? "0" : reader.GetInt32(1).ToString();
                        cc.diagSheetRecordsCounts.Add(state, count);
                    }
                    reader.NextResult();
                }

                // In the LIKE pattern the brackets make each underscore literal, so only names
                // containing "_MUX_" match, e.g. A_MUX_01.xml but not AMUX1. Rows whose State
                // equals the compared value are left out, and so are rows with NULL State, because
                // a comparison with NULL is unknown in SQL.
                OdbcCommand dbcmd_mux = new OdbcCommand("SELECT count(*) FROM DiagnosticSheetRecords WHERE FileName LIKE '%[_]MUX[_]%' AND NOT( State = 'Sent#1196' );", DatabaseConnection);
                String count_unsent_mux = dbcmd_mux.ExecuteScalar().ToString();
                cc.diagSheetRecordsCounts.Add("unsent_MUX", count_unsent_mux);


                // Same count for file names containing "_FCK_".
                OdbcCommand dbcmd_fck = new OdbcCommand("SELECT count(*) FROM DiagnosticSheetRecords WHERE FileName LIKE '%[_]FCK[_]%' AND NOT( State = 'Sent#1196' );", DatabaseConnection);
                String count_unsent_fck = dbcmd_fck.ExecuteScalar().ToString();
                cc.diagSheetRecordsCounts.Add("unsent_FCK", count_unsent_fck);



                DatabaseConnection.Close();
            }
            catch (Exception e)
            {
                Trace.WriteLine("Exception processing diagsheet mdb '" + diagSheetMDBPath + "': '" + e.Message + "'");
                // Closing in the handler releases the database file even when a query failed
                // midway.
                DatabaseConnection.Close();
                return false;
            }
            return true;
        }

        /// <summary>
        /// Try to read relevant informations from local computer registry. 
        /// Returns any versions found in registry, extracts the ones relative to 'Clip'
        /// </summary>
        /// <returns>
        /// empty string when reading or exctraction fails
        /// </returns>
        public static string readClipVersion(out string installMethod, out string installDate, out string installShieldVersion, out string installLNG, out string installCountry)
        {
            Trace.WriteLine("Begin readClipVersion");
            string clipVersion = string.Empty;
            installMethod = string.Empty;
            installDate = string.Empty;
            installShieldVersion = string.Empty;
            installLNG = string.Empty;
            installCountry = string.Empty;
            try
            {
                // All six values come from this one HKLM key; if it is absent, rk is null and the
                // first GetValue throws, so every out value stays empty.
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\OBBEMEX SA\\CLIP\\4.00");

                string versionsString = (string)rk.GetValue("versionCD");
                // If versionCD is missing, GetValue returns null and Regex.Match throws, so the
                // install values below are never read and stay empty.
                extractProductVersion(versionsString, out clipVersion);
                // GetValue returns null for an absent value, so these outs can end up null rather
                // than empty.
                installMethod = (string)rk.GetValue("InstallationType");
                installDate = (string)rk.GetValue("InstallationDate");
                installShieldVersion = (string)rk.GetValue("version");
                installLNG = (string)rk.GetValue("langue");
                installCountry = (string)rk.GetValue("PAYS");
            }
            catch (Exception ex)
            {
                Trace.WriteLine("ERROR reading Clip version from registry: " + ex.Message);
            }
            return clipVersion;
        }

        // From a paragraph like "bla bla 1.2.3.4 bla bla" returns "1.2.3.4"
        private static bool extractProductVersion(string versionsString, out string productVersion)
        {
            bool extractionOk = false;
            Regex regex = new Regex("(\\d+\\.\\d+\\.\\d+\\.\\d+)");
            productVersion = "";
            Match match = regex.Match(versionsString);
            if (match.Success)
            {
                productVersion = match.Groups[0].Value;
                extractionOk = true;
            }
            return extractionOk;
        }

        /// <summary>
        /// Use MANAGEMENT to read the SN of the machine. Very slow method.
        /// </summary>
        /// <returns>
        /// String with the machine serial number
        /// </returns>
        private static string readBiosSerialNumber()
        {
            Trace.WriteLine("Begin readBiosSerialNumber");
            string SN = string.Empty;
            try
            {
                ManagementObjectSearcher query = new ManagementObjectSearcher("SELECT * FROM Win32_BIOS");
                // If several BIOS objects are returned the last serial number wins; a null
                // property throws on ToString and keeps whatever was read before.
                foreach (ManagementObject mgtObject in query.Get())
                {
                    SN = mgtObject["SerialNumber"].ToString();
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR reading BIOS serial number: " + e.Message);
            }
            if (string.IsNullOrEmpty(SN))
            {
                Trace.WriteLine("Unable to read BIOS serial number");
            }
            return SN;
        }

        /// <summary>
        /// Use WMI to read the Model of the machine.
        /// </summary>
        /// <returns>
        /// String with the machine Model
        /// </returns>
        private static string readComputerModel()
        {
            Trace.WriteLine("Begin readComputerModel");
            string Model = string.Empty;
            try
            {
                ManagementObjectSearcher query = new ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem");
                // As with the serial number, the last returned object decides the model.
                foreach (ManagementObject mgtObject in query.Get())
                {
                    Model = mgtObject["Model"].ToString();
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR reading model: " + e.Message);
            }
            if (string.IsNullOrEmpty(Model))
            {
                Trace.WriteLine("Unable to read model");
            }
            return Model;
        }

        /// <summary>
        /// Use WMI to read the Manufacturer of the machine.
        /// </summary>
        /// <returns>
        /// String with the machine Manufacturer
        /// </returns>
        private static string readComputerManufacturer()
        {
            Trace.WriteLine("Begin readComputerManufacturer");
            string Manufacturer = string.Empty;
            try
            {
                ManagementObjectSearcher query = new ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem");
                // Runs the same Win32_ComputerSystem query again rather than sharing the result
                // with readComputerModel.
                foreach (ManagementObject mgtObject in query.Get())
                {
                    Manufacturer = mgtObject["Manufacturer"].ToString();
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR reading manufacturer: " + e.Message);
            }
            if (string.IsNullOrEmpty(Manufacturer))
            {
                Trace.WriteLine("Unable to read manufacturer");
            }
            return Manufacturer;
        }

        /// <summary>
        /// Method to read configuration parameter which are mandatory (SN, version) for CLIP and Configuration Tool to work
        /// into the "ClipConfiguration" object
        /// </summary>
        ///<returns>
        /// false if some data are empty
        /// true if all data are filled
        /// </returns>
        private static bool readMandatoryData(ClipConfiguration cc)
        {
            Trace.WriteLine("Begin readMandatoryData");
            // Starts true and only the version and serial number can clear it; model and
            // manufacturer are stored but never make the result false.
            bool isSuccess = true;

            // The out arguments write straight into cc's fields, so install data is kept even when
            // versionCD holds no four-part version.
            cc.ClipVersion = readClipVersion(
                    out cc.ClipInstallMethod,
                    out cc.ClipInstallDate,
                    out cc.ClipInstallShieldVersion,
                    out cc.ClipInstallLanguage,
                    out cc.ClipInstallCountry);
            if (string.IsNullOrEmpty(cc.ClipVersion))
            {
                Trace.WriteLine("WARNING: Clip version is empty");
                isSuccess = false;
            }

            cc.SerialNumber = readBiosSerialNumber();
            if (string.IsNullOrEmpty(cc.SerialNumber))
            {
                Trace.WriteLine("WARNING: Clip serial number is empty");
                isSuccess = false;
            }
            else
            {
                Trace.WriteLine("SN=" + cc.SerialNumber);
            }

            cc.Model = readComputerModel();
            cc.Manufacturer = readComputerManufacturer();

            return isSuccess;
        }

        /// <summary>
        /// Turns each settings entry "logicalName;path[;mode]" into one or more entries mapping a
        /// logical name to "fullPath" or "fullPath;mode". The path may hold environment variables,
        /// a relative directory and a wildcard file name. Example: "CFG;..\conf\*.ini;RO" matching
        /// a.ini and b.ini yields CFG and CFG_1. Entries with under two parts or no match are
        /// logged and skipped, and the first file under a logical name wins.
        /// </summary>
        private static Dictionary<string, string> readParamFilesFromConfiguration()
        {
            Trace.WriteLine("Begin readParamFilesFromConfiguration");
            string exeDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);

            Dictionary<string, string> filesFound = new Dictionary<string, string>();

            foreach (String paramFile in ClipCfgMan.Properties.Settings.Default.ParamsFiles)
            {
                String[] paramFileParts = paramFile.Split(';');

                // An entry such as "CFG" alone is skipped; parts beyond the third are ignored.
                if (paramFileParts.Length < 2) // if a modeis provided, we will still use the first two parts
                {
                    Trace.WriteLine("ParamFile contains not well formed entry: " + paramFile);
                    continue;
                }

                string basicLogicalName = paramFileParts[0];
                string configFilePath = paramFileParts[1];

                string suffix = string.Empty;
                if (2 < paramFileParts.Length)
                {
                    suffix = ";" + paramFileParts[2]; // if a mode is provided, preserve it after the path
                }

                // Expansion happens before the directory is split from the file name, so a
                // variable may stand for a whole directory.
                string expandedFilePath = Environment.ExpandEnvironmentVariables(configFilePath);
                try
                {
                    string directoryPart = Path.GetDirectoryName(expandedFilePath);
                    // A relative or empty directory is anchored at the executable's folder, not at
                    // the process's current directory.
                    if (!Path.IsPathRooted(directoryPart))
                    {
                        directoryPart = Path.GetFullPath(Path.Combine(exeDir, directoryPart));
                    }
                    // Once directoryPart is rooted, as it is after the step above, Path.Combine
                    // returns it unchanged.
                    string absolutePath = Path.Combine(exeDir, directoryPart);

                    string fileName = Path.GetFileName(expandedFilePath);

                    // The file name may be a wildcard; the order of matches decides which file
                    // gets the plain logical name.
                    String[] sourceFileArray = Directory.GetFiles(absolutePath, fileName);

                    if (0 == sourceFileArray.Length)
                    {
                        Trace.WriteLine("ERROR: ParamFile file not found in entry: " + paramFile);
                        continue;
                    }

                    for (int i = 0; i < sourceFileArray.Length; ++i)
                    {
                        string logicalName = basicLogicalName;
                        if (0 < i) // the first file gets the original logical name 
                        {
                            // Numbering follows the match index, so a skipped debug file still
                            // uses up its number: if the second match is skipped, the third
                            // becomes CFG_2.
                            logicalName = string.Format("{0}_{1}", basicLogicalName, i);
                        }
                        string fullPath = Path.GetFullPath(sourceFileArray[i]);

                        // Any match whose full path contains "_DEBUG", in a folder name as well as
                        // the file name, is left out; the test is case-sensitive.
                        if (fullPath.Contains("_DEBUG"))
                        {
                            Trace.WriteLine("file '" + fullPath + "' is a debug file, skipping");
                            continue;
                        }
                        // Two settings entries with the same logical name keep the first file; the
                        // later one is only logged.
                        if (filesFound.ContainsKey(logicalName))
                        {
                            Trace.WriteLine("ERROR: ParamFile duplicate logicalName in entry: " + logicalName);
                        }
                        else
                        {
                            Trace.WriteLine(string.Format("ParamFile found: <{0}> with logical name <{1}> ", fullPath, logicalName));
                            filesFound.Add(logicalName, fullPath + suffix);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure such as a missing directory ends only this entry; the loop moves
                    // on to the next one.
                    Trace.WriteLine("ERROR: ParamFile '" + configFilePath + "': '" + ex.Message + "'");
                }
            }
            return filesFound;
        }

        /// <summary>
        /// Builds one NetworkAdapter per interface reported by .NET from its IP properties and the
        /// registry, then stores it only if the WMI check for the running Windows version accepts
        /// it.
        /// </summary>
        private static void readNetworkAdapterSettings(ClipConfiguration cc)
        {
            Trace.WriteLine("Begin readNetworkAdapterSettings");
            foreach(NetworkInterface networkInterface in NetworkInterface.GetAllNetworkInterfaces())
            {
                ClipConfiguration.NetworkConfiguration.NetworkAdapter adapter = 
                    new ClipConfiguration.NetworkConfiguration.NetworkAdapter();

                adapter.CardName = networkInterface.Description;
                adapter.AdapterType = networkInterface.NetworkInterfaceType.ToString();
                adapter.MacAddress = networkInterface.GetPhysicalAddress().ToString();
                
                Trace.WriteLine("Analysing network interface: " + networkInterface.Description);

                string networkGUID = networkInterface.Id;
                IPInterfaceProperties ips = networkInterface.GetIPProperties();

                getNetworkAdapterIpSettings(adapter, ips);
                // An adapter counts as manual when at least one address collected above had both
                // prefix and suffix origin Manual; an empty string means automatic.
                adapter.DhcpConfiguration = adapter.IpAddress.Length > 0 ? Constants.Manual : Constants.Automatic;
                adapter.DhcpConfigurationV6 = adapter.IpAddressV6.Length > 0 ? Constants.Manual : Constants.Automatic;
                // DNS mode comes from the registry by interface GUID, separately for IPv4 and
                // IPv6.
                adapter.DnsConfiguration = getIsDnsManual(networkGUID, false) ? Constants.Manual : Constants.Automatic;
                adapter.DnsConfigurationV6 = getIsDnsManual(networkGUID, true) ? Constants.Manual : Constants.Automatic;

                bool isValidAdapter = false;
                //Windows 7 and above
                if (System.Environment.OSVersion.Version.Major > 5)
                {
                    // Major version above 5 covers Vista and later, where the GUID is matched
                    // directly on CIM_NetworkAdapter; version 5 systems go through the
                    // configuration Index instead.
                    isValidAdapter = getNetworkAdapterWmiSettingsWin7(adapter, networkGUID);
                }
                else//windows XP and identical
                {
                    isValidAdapter = getNetworkAdapterWmiSettingsWinXP(adapter, networkGUID);
                }

                if (!isValidAdapter)
                {
                    Trace.WriteLine("skipping Adapter: " + adapter.CardName);
                    continue;
                }
                Trace.WriteLine("storing Adapter: " + adapter.CardName);
                cc.NetworkConfigurations.NetworkAdapters.Add(adapter);

            }
        }

        private static void getNetworkAdapterIpSettings(ClipConfiguration.NetworkConfiguration.NetworkAdapter adapter, IPInterfaceProperties ips)
        {
            if (ips.UnicastAddresses.Count > 0)
            {
                foreach (UnicastIPAddressInformation ipInfo in ips.UnicastAddresses)
                {
                    
                 if(ipInfo.PrefixOrigin== PrefixOrigin.Manual && ipInfo.SuffixOrigin== SuffixOrigin.Manual)
                 {
                    if (ipInfo.Address.AddressFamily == AddressFamily.InterNetwork)
                    {
                        adapter.IpAddress += ipInfo.Address; 
                        // When the mask is null the address is stored without a prefix length.
                        if (ipInfo.IPv4Mask != null)
                        {
                            adapter.IpAddress += "/" + SubnetToCIDR(ipInfo.IPv4Mask); 
                        }
                        adapter.IpAddress += ";";
                    }
                    else if(ipInfo.Address.AddressFamily == AddressFamily.InterNetworkV6) 
                    {
                        adapter.IpAddressV6 += ipInfo.Address + ";";
                    }
                   }
                }
            }
            if (ips.DnsAddresses.Count > 0)
            {
                foreach (IPAddress dns in ips.DnsAddresses)
                {
                    if (dns.AddressFamily == AddressFamily.InterNetwork)
                    {
                        adapter.Dns += dns + ";";
                    }
                    else if( dns.AddressFamily == AddressFamily.InterNetworkV6)
                    {
                        adapter.DnsV6 += dns + ";";
                    }
                }
            }
            if (ips.GatewayAddresses.Count > 0)
            {
                foreach (GatewayIPAddressInformation gateway in ips.GatewayAddresses)
                {
                    if (gateway.Address.AddressFamily == AddressFamily.InterNetwork)
                    {
                        adapter.Gateway += gateway.Address + ";";
                    }
                    else if( gateway.Address.AddressFamily == AddressFamily.InterNetworkV6)
                    {
                        adapter.GatewayV6 += gateway.Address + ";";
                    }
                }
            }
        }

        /// <summary>
        /// Finds the CIM_NetworkAdapter whose GUID contains the interface Id, compared
        /// case-insensitively, and copies product name, MAC and PNP ID onto the adapter while
        /// applying the rejection rules. Returns false when no object matches or a rule rejects the
        /// match.
        /// </summary>
        private static bool getNetworkAdapterWmiSettingsWin7(ClipConfiguration.NetworkConfiguration.NetworkAdapter adapter, string adapterGUID)
        {
            bool skipAdapter = true;
            try
            {
                ManagementObjectSearcher query = new ManagementObjectSearcher("SELECT * FROM CIM_NetworkAdapter");
                foreach (ManagementBaseObject mgtObject in query.Get())
                {
                    if (mgtObject.Properties["GUID"].Value != null && mgtObject.Properties["GUID"].Value.ToString().ToLower().Contains(adapterGUID.ToLower()))
                    {
                        // A match starts as accepted (false), and any Microsoft, ROOT or "{" PNP
                        // ID, or non-physical flag sets it true. The method returns its negation.
                        skipAdapter = false;
                        // Properties are visited in WMI's order and the loop stops at the first
                        // rejecting one, so values after it, such as a later MACAddress, are not
                        // copied onto a rejected adapter.
                        foreach (PropertyData prop in mgtObject.Properties)
                        {
                            if (prop.Value != null)
                            {
                                switch (prop.Name)
                                {
                                    case "Manufacturer":
                                        if (prop.Value.ToString().Equals("Microsoft"))
                                        {
                                            skipAdapter = true;//skipping adapters with Microsoft as manufacturer 
                                        }
                                        break;

                                    case "ProductName":
                                        if (adapter.CardName != prop.Value.ToString())
                                        {
                                            adapter.CardName = prop.Value.ToString();
                                        }
                                        break;

                                    case "MACAddress":
                                        adapter.MacAddress = prop.Value.ToString();
                                        break;

                                    case "PNPDeviceID":
                                        if (prop.Value.ToString().StartsWith("ROOT") || prop.Value.ToString().StartsWith("{"))
                                        {
                                            skipAdapter = true;//skipping virtual adapters
                                        }
                                        adapter.PnpDeviceId = prop.Value.ToString();
                                        break;

                                    case "PhysicalAdapter":
                                        if (prop.Value.ToString().ToLower().Equals("false"))
                                        {
                                            skipAdapter = true;//skipping virtual adapters
                                        }
                                        break;

                                    default:
                                        break;
                                }
                                if (skipAdapter)
                                {
                                    break;
                                }
                            }
                        }
                        // A rejected match ends the search; an accepted one lets the scan go on,
                        // and a later object whose GUID also matches can still reject it.
                        if (skipAdapter)
                        {
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // An exception leaves skipAdapter as it was when the error struck, and the result
                // is its negation.
                Trace.WriteLine("ERROR reading wmi data for adapter " + adapter.CardName + ", exception: " + e.Message);
            }
            return !skipAdapter;
        }

        private static bool getNetworkAdapterWmiSettingsWinXP(ClipConfiguration.NetworkConfiguration.NetworkAdapter adapter, string adapterGUID)
        {
            bool skipAdapter = true;
            try
            {
                // The GUID is placed inside a quoted WQL literal, so backslashes and single quotes
                // are escaped first.
                string escapedGUID = (adapterGUID ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'");
                ManagementObjectSearcher query2 = new ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE SettingID='" + escapedGUID + "'");
                // Stays 0 when no configuration has this SettingID, so the second query then looks
                // up index 0; with several matches the last index wins.
                uint adapterIndex = 0;
                foreach (ManagementBaseObject mgtObject in query2.Get())
                {

                    adapterIndex = (uint)mgtObject.GetPropertyValue("Index");
                }
                // Index links Win32_NetworkAdapterConfiguration to Win32_NetworkAdapter; the rules
                // below mirror the newer-Windows method, except that a rejecting PNPDeviceID is
                // not stored.
                query2 = new ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapter WHERE Index='" + adapterIndex + "'");

                foreach (ManagementBaseObject mgtObject in query2.Get())
                {
                    skipAdapter = false;
                    foreach (PropertyData prop in mgtObject.Properties)
                    {
                        if (prop.Value != null)
                        {
                            switch (prop.Name)
                            {
                                case "Manufacturer":
                                    if (prop.Value.ToString().Equals("Microsoft"))
                                    {
                                        skipAdapter = true;//skipping adapters with Microsoft as manufacturer 
                                    }
                                    break;

                                case "ProductName":
                                    if (adapter.CardName != prop.Value.ToString())
                                    {
                                        adapter.CardName = prop.Value.ToString();
                                    }
                                    break;

                                case "MACAddress":
                                    adapter.MacAddress = prop.Value.ToString();
                                    break;

                                case "PNPDeviceID":
                                    if (prop.Value.ToString().StartsWith("ROOT") || prop.Value.ToString().StartsWith("{"))
                                    {
                                        skipAdapter = true;//skipping virtual adapters
                                        break;
                                    }
                                    adapter.PnpDeviceId = prop.Value.ToString();
                                    break;

                                case "PhysicalAdapter":
                                    if (prop.Value.ToString().ToLower().Equals("false"))
                                    {
                                        skipAdapter = true;//skipping virtual adapters
                                    }
                                    break;
                                default:
                                    break;
                            }
                            if (skipAdapter)
                            {
                                break;
                            }
                        }
                    }
                    if (skipAdapter)
                    {
                        break;
                    }
                }

            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR reading wmi data for adapter " + adapter.CardName + ", exception: " + e.Message);
            }
            return !skipAdapter;
        }

        private static uint SubnetToCIDR(IPAddress subnetAddress)
        {
            byte[] ba = subnetAddress.GetAddressBytes();
            uint sa = System.Convert.ToUInt32(ba[0]) * 256 * 256 * 256 +
                      System.Convert.ToUInt32(ba[1]) * 256 * 256 +
                      System.Convert.ToUInt32(ba[2]) * 256 +
                      System.Convert.ToUInt32(ba[3]);
            uint mask = 0x80000000;
            uint cidr = 0;
            for (int i = 0; i < 32; ++i)
            {
                // The masked value equals the mask exactly when the bit under test is set.
                if (!(mask & sa).Equals(mask))
                {
                    break;
                }
                ++cidr;
                mask = mask >> 1;
            }
            return cidr;
        }

        /// <summary>
        /// Reads the current user's Internet Settings into cc.NetworkConfigurations: two flags from
        /// the binary DefaultConnectionSettings value, then the script URL, proxy switch, proxy
        /// server list and bypass list as text.
        /// </summary>
        private static void readNetworkProxySettings(ClipConfiguration cc)
        {
            Trace.WriteLine("Begin readNetworkProxySettings");
            string internet_setting_key = "HKEY_CURRENT_USER\\Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings";
            object o;

            try
            {
                string registryPathConnection = internet_setting_key + "\\Connections";
                string registrykeyConnectionSettings = "DefaultConnectionSettings";
                Byte[] tmp = new Byte[9];
                // GetValue returns the 9-byte zero buffer when the value is missing, giving False
                // for both flags; when the key itself is missing it returns null and the cast
                // below throws into the catch.
                o = Registry.GetValue(registryPathConnection, registrykeyConnectionSettings, tmp);
                // Byte 8 holds the flags: bit 3 is read as automatic detection and bit 2 as use of
                // a configuration script. For a byte of 0x09, binary 1001, auto-detect is True and
                // the script flag False.
                Byte bDefConnSettings = ((Byte[])o)[8];

                if (1 == ((1 & (bDefConnSettings >> 3))))
                {
                    cc.NetworkConfigurations.AutoDetectConnectionParameters = "True";
                }
                else
                {
                    cc.NetworkConfigurations.AutoDetectConnectionParameters = "False";
                }
                if (1 == ((1 & (bDefConnSettings >> 2))))
                {
                    cc.NetworkConfigurations.UseConfigurationScript = "True";
                }
                else
                {
                    cc.NetworkConfigurations.UseConfigurationScript = "False";
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR retrieveing Proxy Connection parameters: " + e.Message);
            }

            // Absent values fall back to an empty string, so a missing AutoConfigURL stores empty
            // text.
            o = Registry.GetValue(internet_setting_key, "AutoConfigURL", "");
            cc.NetworkConfigurations.ConfigurationScriptAddress = o.ToString();

            o = Registry.GetValue(internet_setting_key, "ProxyEnable", "");
            // ProxyEnable is stored as a number; only its text "1" gives Yes, anything else,
            // absence included, gives No.
            cc.NetworkConfigurations.UseProxyForNetworkConnection = o.ToString().Equals("1") ? Constants.Yes : Constants.No;

            o = Registry.GetValue(internet_setting_key, "ProxyServer", "");
            cc.NetworkConfigurations.ProxyAddresses = o.ToString();

            o = Registry.GetValue(internet_setting_key, "ProxyOverride", "");
            // Yes when the bypass list contains "local" anywhere, for example a <local> entry.
            cc.NetworkConfigurations.DontUseProxyForLocalConnection = o.ToString().Contains("local") ? Constants.Yes : Constants.No;
            
        }

        private static bool getIsDnsManual(string adapterGUID, bool ipV6)
        {
            string interfacePath = "Tcpip";
            if (ipV6)
            {
                interfacePath = "TCPIP6";
            }

            string registryPath = string.Format("HKEY_LOCAL_MACHINE\\SYSTEM\\CurrentControlSet\\Services\\{0}\\Parameters\\Interfaces\\{1}"
                , interfacePath , adapterGUID.ToLower());
            try
            {
                //arbitrary decision to say DNS is manual when:
                // NameServer key exist
                // NameServer value not empty
                // a  NameServer is provided (IE value different than 0.0.0.0 that is set when providing a gateway to be able to resolve addresses. Cf. Tm086944) 
                //
                // Other possibilities not used: "interfacePath\Parameters\NoNameServer"
                object o = Registry.GetValue(registryPath, "NameServer", "");
                if (null == o || string.IsNullOrEmpty(o.ToString()))
                {
                    return false;
                }
                else if (!o.ToString().StartsWith("0.0.0.0"))
                {
                    Trace.WriteLine("DNS is manual : " + o.ToString());
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine("ERROR DNS configuration from registry: " + ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads EnableDHCP for the interface: 1 means automatic and returns false, any other
        /// number returns true. A missing value defaults to 0 and so reads as manual, while a
        /// missing key makes GetValue return null and gives false.
        /// </summary>
        [Obsolete("The method does not retrieve DHCP settings for IPv6, see Tm089916")]
        private static bool getIsDhcpManual(string adapterGUID, bool ipV6)
        {
            string interfacePath = "Tcpip";
            if (ipV6)
            {
                interfacePath = "TCPIP6";
            }

            string registryPath = string.Format("HKEY_LOCAL_MACHINE\\SYSTEM\\CurrentControlSet\\Services\\{0}\\Parameters\\Interfaces\\{1}"
                , interfacePath, adapterGUID.ToLower());
            try
            {
                object o = Registry.GetValue(registryPath, "EnableDHCP", 0);
                if (null == o)
                {
                    return false;
                }
                else if (1 == (int)o)
                {
                    Trace.WriteLine("DHCP is automatic");
                    return false;
                }
                else
                {
                    Trace.WriteLine("DHCP is manual");
                    return true;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine("ERROR DHCP configuration from registry: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Collects the files sharing one base name and decides which one is the main file and what
        /// link type the group has. Being a struct, a copy taken from a dictionary must be written
        /// back after addFile, while the siblings dictionary is shared between copies.
        /// </summary>
        private struct TRpgTraceFileInfo
        {
            public string m_baseName;
            /// <summary>
            /// Full path of the file whose TYPE field is read; empty after the group turns
            /// ambiguous.
            /// </summary>
            public string m_mainFile;
            /// <summary>
            /// Prefix of the first prefixed file, underscore included, e.g. "AAA_"; empty while
            /// only unprefixed files were added.
            /// </summary>
            public string m_linkType;
            /// <summary>
            /// Set once two different prefixes appear in the group and never cleared afterwards.
            /// </summary>
            public Boolean m_isAmbiguous;
            /// <summary>
            /// Maps each added full path to its prefix; its Count is the group size that decides
            /// Sent or Unsent.
            /// </summary>
            private Dictionary<string, string> m_siblingsDic;

            public int getSiblingsCount() { return m_siblingsDic.Count; }

            public bool isOrphan()
            {
                // True only for a group made of one unprefixed file, such as RPG_TRACE_012 with no
                // prefixed companion.
                return (0 == m_linkType.Length) && (1 == m_siblingsDic.Count);
            }

            public TRpgTraceFileInfo(string filePath)
            {
                m_siblingsDic = new Dictionary<string, string>();
                m_isAmbiguous = false;
                m_mainFile = "";
                m_linkType = "";
                m_baseName = "";
                // The constructor goes through addFile, so the first file sets the base name and,
                // if prefixed, the link type.
                addFile(filePath);
            }

            // If prefix is not empty, we have a file named "<prefix>_RPG_TRACE_<number>" , and the base name is everything from the "RPG_TRACE_" part.
            // otherwhise the base name is the whole file name
            public static string getBaseName(string filePath, ref string prefix)
            {
                string fileName = Path.GetFileName(filePath);
                int index = fileName.IndexOf(s_strRPG_TRACE);
                if (0 > index)
                {
                    return "";
                }
                // Example: "AAA_RPG_TRACE_012" gives prefix "AAA_" and base name "RPG_TRACE_012";
                // a name without the marker returns an empty base name and leaves prefix
                // untouched.
                if (0 < index)
                {
                    prefix = fileName.Substring(0, index);
                }
                else
                {
                    prefix = "" ;
                }

                return fileName.Substring(index);
            }


            // file name pattern:  [<prefix>_]RPG_TRACE_<number>
            public bool addFile(string filePath)
            {
                // strip path and get the base and optional prefixes 

                string fullPath = Path.GetFullPath(filePath);
                // A duplicate path is refused before anything changes, so the group size does not
                // grow.
                if (m_siblingsDic.ContainsKey(fullPath))
                {
                    Trace.WriteLine(string.Format("ERROR: file '{0}' has already been added", fullPath));
                    return false;
                }

                string prefix = "";
                string baseName = getBaseName(fullPath, ref prefix);

                // The file is recorded as a sibling before the base name check, so a file rejected
                // below for a different base name still counts toward the group size.
                m_siblingsDic.Add(fullPath, prefix);

                if (0 == m_baseName.Length)
                {
                    m_baseName = baseName;
                }
                else if (m_baseName != baseName)
                {
                    Trace.WriteLine(string.Format("ERROR: file '{0}'  does not have base name '{1}'", filePath, m_baseName));
                    return false;
                }


                // An unprefixed file becomes main only while no main file is set, so a prefixed
                // file added earlier keeps that role.
                if (0 == prefix.Length)
                {
                    // first "empty" prefix is main file
                    if (0 == m_mainFile.Length)
                    {
                        m_mainFile = fullPath;
                    }
                    return true;
                }

                // The first prefixed file fixes the link type and takes over as main file, even
                // when an unprefixed file was added before it.
                if (0 == m_linkType.Length)
                {
                    m_linkType = prefix;
                    m_mainFile = fullPath;
                    return true;
                }
                else if (m_linkType != prefix)
                {
                    // another AMBIGUOUS info! 
                    m_isAmbiguous = true;
                    // With the main file cleared, analyzeRPGTraceFile relies on m_isAmbiguous and
                    // never loads a file for this group.
                    m_mainFile = "";
                    return false;
                }

                // A further file with the same prefix changes nothing but the sibling count.
                return true;
            }
        }
    }
}
