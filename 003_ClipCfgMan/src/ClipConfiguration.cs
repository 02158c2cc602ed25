/*
 * Holds one snapshot of the Clip installation: its diagnostic counts, the platform identity,
 * selected parameter files and network settings. It can write all of this as XML and read part of
 * it back. ToXml writes every field through an XmlWriter into a UTF-8 string, embedding each
 * listed parameter file as gzip-compressed base64, as raw XML or as CDATA, and then reparses the
 * string into an XmlDocument. FromXML reads back only the Clip version and its install attributes
 * from a saved document, which is all the backup's version test needs.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Xml;

namespace ClipCfgMan
{
    class ClipConfiguration
    {
        /// <summary>
        /// File format version written as the root's version attribute; Backup sets it from
        /// Constants.ccFileVersion before serializing.
        /// </summary>
        public string version = string.Empty;

        //CLIP
        public string ClipVersion = string.Empty;
        /// <summary>
        /// The install fields become attributes of the Version element. FromXML reads them back
        /// only as a group, and only when InstallMethod is present.
        /// </summary>
        public string ClipInstallMethod = string.Empty;
        public string ClipInstallDate = string.Empty;
        public string ClipInstallShieldVersion = string.Empty;
        public string ClipInstallLanguage = string.Empty;
        public string ClipInstallCountry = string.Empty;
        /// <summary>
        /// These element and attribute names are shared by ToXml and FromXML. Changing one changes
        /// the saved format, and the Version element name must keep matching
        /// Constants.clipVersionXPathLcf.
        /// </summary>
        private const string clipVersionNodeName = "Version";
        private const string clipInstallMethodAttName = "InstallMethod";
        private const string clipInstallDateAttName = "InstallDate";
        private const string clipInstallLanguageAttName = "InstallLanguage";
        private const string clipInstallCountryAttName = "InstallCountry";
        private const string clipInstallShieldVersionAttName = "InstallShieldVersion";

        //diagSheets
        public Dictionary<string, string> diagSheetRecordsCounts = new Dictionary<string, string>();
        /// <summary>
        /// Counts arrive as strings keyed by record type, with an optional '#' suffix. ToXml sums
        /// them per prefix into attributes of the DiagSheets element, plus a Total attribute
        /// holding the sum over all keys.
        /// </summary>
        private const string diagSheetsNodeName = "DiagSheets";
        private const string diagSheetsTotalAttName = "Total";

        //RpgTraceFiles
        public Dictionary<string, int> rpgTraceFileCounts = new Dictionary<string, int>();
        /// <summary>
        /// Each key of rpgTraceFileCounts becomes an attribute name on the RpgTraceFiles element,
        /// with its count as the value.
        /// </summary>
        private const string RpgTraceFilesNodeName = "RpgTraceFiles";

        //platform
        public string SerialNumber = string.Empty;
        /// <summary>
        /// The platform fields are written as the text of SerialNumber, Model and Manufacturer
        /// elements under Platform; Backup also logs SerialNumber when submitting.
        /// </summary>
        public string Model = string.Empty;
        public string Manufacturer = string.Empty;

        //config files
        public List<ParamsFile> ParamsFiles = new List<ParamsFile>();

        //Network
        public NetworkConfiguration NetworkConfigurations = new NetworkConfiguration();
        
        /// <summary>
        /// Written as the root's UploadDateTimeUTC attribute in Constants.DateTimeFormat; it keeps
        /// its default DateTime value unless it is set before ToXml.
        /// </summary>
        public DateTime uploadDateTimeUTC;

        /// <summary>
        /// Counts occurrences per key: the first call for a key stores 1 and each later call adds
        /// 1, so three calls with the same key leave 3.
        /// </summary>
        public void incrementRpgTraceCount(string infoType)
        {
            if (false == rpgTraceFileCounts.ContainsKey(infoType))
            {
                rpgTraceFileCounts.Add(infoType, 1);
            }
            else
            {
                rpgTraceFileCounts[infoType]++;
            }
        }

        /// <summary>
        /// Each adapter becomes one NetworkAdapter element. The proxy fields then go into
        /// ProxyConfiguration and NetworkProxyServer elements, in that order, inside the
        /// NetworkConfiguration element.
        /// </summary>
        internal class NetworkConfiguration
        {
            /// <summary>
            /// Each field becomes a child element of the same name, written in declaration order;
            /// an empty string gives an empty element.
            /// </summary>
            internal class NetworkAdapter
            {
                public string PnpDeviceId = string.Empty;
                public string CardName = string.Empty;
                public string AdapterType = string.Empty;
                public string MacAddress = string.Empty;
                public string DhcpConfiguration = string.Empty;
                public string DhcpConfigurationV6 = string.Empty;
                public string IpAddress = string.Empty;
                public string IpAddressV6 = string.Empty;
                public string Gateway = string.Empty;
                public string GatewayV6 = string.Empty;
                public string DnsConfiguration = string.Empty;
                public string DnsConfigurationV6 = string.Empty;
                public string Dns = string.Empty;
                public string DnsV6 = string.Empty;
            }

            public List<NetworkAdapter> NetworkAdapters = new List<NetworkAdapter>();
            /// <summary>
            /// The first three proxy fields are written under ProxyConfiguration and the last three
            /// under NetworkProxyServer.
            /// </summary>
            public string AutoDetectConnectionParameters = string.Empty;
            public string UseConfigurationScript = string.Empty;
            public string ConfigurationScriptAddress = string.Empty;

            public string UseProxyForNetworkConnection = string.Empty;
            public string ProxyAddresses = string.Empty;
            public string DontUseProxyForLocalConnection = string.Empty;
        }

        /// <summary>
        /// Describes one file to embed. logicalName and path become attributes; mode 'C' selects
        /// gzip plus base64, and any other value, including empty, selects loading the file as XML.
        /// </summary>
        internal class ParamsFile
        {
            public string logicalName = string.Empty;
            public string path = string.Empty;
            public string mode = string.Empty;
        }

        /// <summary>
        /// Returns true once the Clip version text is found. It returns false for unparsable XML,
        /// for a missing Version text node, or for any exception while reading attributes. Only the
        /// Clip fields are filled; all other fields keep their current values.
        /// </summary>
        public bool FromXML(string xmlContents)
        {
            Trace.WriteLine("Begin FromXML");

            XmlDocument lcfDoc = XmlHelper.stringToXml(xmlContents);
            if (lcfDoc == null) 
            {
                Trace.WriteLine("ERROR: no xml contents or invalid xml: " + xmlContents);
                return false; 
            }

            // If InstallMethod is present, the other four attributes are read without null checks.
            // A document missing one of them ends in the catch, and FromXML returns false while
            // the ClipVersion already assigned stays set.
            try
            {
                // A Version element with no text has no text node. A snapshot saved with an empty
                // ClipVersion therefore fails here, and Backup then treats that LCF as unreadable
                // and deletes it.
                XmlNode clipVersionNode = lcfDoc.SelectSingleNode(Constants.clipVersionXPathLcf);
                if (clipVersionNode == null)
                {
                    return false;
                }

                // The XPath selects the text node, so Value is the version string itself and the
                // install attributes sit on its parent, the Version element.
                this.ClipVersion = clipVersionNode.Value;
                XmlNode clipVersionElement = clipVersionNode.ParentNode;
                XmlNode clipInstallMethodAttNode = clipVersionElement.SelectSingleNode("@" + clipInstallMethodAttName);
                if (clipInstallMethodAttNode != null)
                {
                    this.ClipInstallMethod = clipInstallMethodAttNode.Value;
                    this.ClipInstallDate = clipVersionElement.SelectSingleNode("@" + clipInstallDateAttName).Value;
                    this.ClipInstallLanguage = clipVersionElement.SelectSingleNode("@" + clipInstallLanguageAttName).Value;
                    this.ClipInstallCountry = clipVersionElement.SelectSingleNode("@" + clipInstallCountryAttName).Value;
                    this.ClipInstallShieldVersion = clipVersionElement.SelectSingleNode("@" + clipInstallShieldVersionAttName).Value;
                }
            }
            catch (Exception exception)
            {
                Trace.WriteLine("ERROR reading CC xml: " + exception.Message);
                return false;
            }
            
            return true;
        }
        
        /// <summary>
        /// Builds the whole document in memory with indentation, then reparses it through
        /// XmlHelper.stringToXml, whose result Backup checks for null. Exceptions not caught by a
        /// section's own handler leave ToXml and reach the caller; one example is a failed read in
        /// the CDATA fallback for a parameter file.
        /// </summary>
        public XmlDocument ToXml()
        {
            Trace.WriteLine("Begin ToXml");

            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.Encoding = Encoding.UTF8;
            // For a TextWriter target, XmlWriter takes the declared encoding from the TextWriter's
            // Encoding rather than from settings.Encoding, so the writer is built with UTF-8.
            XmlHelper.StringWriterWithEncoding sw = new XmlHelper.StringWriterWithEncoding(System.Text.Encoding.UTF8);
            using(XmlWriter writer = XmlWriter.Create(sw, settings))
            {
                writer.WriteStartDocument();
                
                //root node - ClipConfigurationFile
                writer.WriteStartElement("ClipConfigurationFile");
                // The root carries the format version and the upload time; the time is formatted
                // with Constants.DateTimeFormat rather than an XML date type.
                writer.WriteAttributeString("version", version);
				string uploadDateTimeString = uploadDateTimeUTC.ToString(Constants.DateTimeFormat);
				writer.WriteAttributeString("UploadDateTimeUTC", uploadDateTimeString);

                //CLIP node
                writer.WriteStartElement("Clip");
                // Attributes must be written before the element's text, so the install attributes
                // come first and WriteString follows them.
                writer.WriteStartElement(clipVersionNodeName);
                writer.WriteAttributeString(clipInstallMethodAttName, ClipInstallMethod);
                writer.WriteAttributeString(clipInstallDateAttName, ClipInstallDate);
                writer.WriteAttributeString(clipInstallLanguageAttName, ClipInstallLanguage);
                writer.WriteAttributeString(clipInstallCountryAttName, ClipInstallCountry);
                writer.WriteAttributeString(clipInstallShieldVersionAttName, ClipInstallShieldVersion);
                writer.WriteString(ClipVersion);
                writer.WriteEndElement();

                //diagSheets node
                writer.WriteStartElement(diagSheetsNodeName);
                // Total sums every key's count. Example: counts A#1=3, A#2=4 and B=2 give
                // attributes A=7, B=2 and Total=9.
                ulong totalDiagSheetEntries = 0u;
                try
                {
                    Dictionary<string, ulong> recordTypeCounts = new Dictionary<string, ulong>();
                    foreach(KeyValuePair<string, string> entry in diagSheetRecordsCounts)
                    {
                        string recordTypeName = string.Empty;
                        // Keys may carry a '#' suffix, and only the part before it becomes the
                        // attribute name; the counts of keys sharing that prefix are added up.
                        string[] tokens = entry.Key.Split('#');
                        if(0 < tokens.Length)
                        {
                            recordTypeName = tokens[0];
                        }

                        string recordCountString = entry.Value;
                        // A non-numeric or negative count throws here, and the catch drops all the
                        // counts and Total, leaving a comment instead.
                        ulong recordCount = Convert.ToUInt64(recordCountString);
                        totalDiagSheetEntries += recordCount;
                        ulong previousCount;
                        // For a prefix seen for the first time, TryGetValue leaves previousCount
                        // at 0, so the first key simply stores its own count.
                        recordTypeCounts.TryGetValue(recordTypeName, out previousCount);
                        recordTypeCounts[recordTypeName] = previousCount + recordCount;
                    }
                    foreach (KeyValuePair<string, ulong> recordType in recordTypeCounts)
                    {
                        writer.WriteAttributeString(recordType.Key, Convert.ToString(recordType.Value));
                    }
                    writer.WriteAttributeString(diagSheetsTotalAttName, Convert.ToString(totalDiagSheetEntries));
                }
                catch (Exception exception)
                {
                    writer.WriteComment("Exception in diagSheets counts management: '" + exception.Message + "'");
                }
                writer.WriteEndElement();

                //rpgTraceFiles node
                writer.WriteStartElement(RpgTraceFilesNodeName);
                try
                {
                    foreach(string rpgTraceFile in rpgTraceFileCounts.Keys)
                    {
                        // A writer error here, such as one for a key that cannot be an attribute
                        // name, ends in the catch, which adds a comment; attributes written before
                        // the error remain.
                        writer.WriteAttributeString(rpgTraceFile, rpgTraceFileCounts[rpgTraceFile].ToString());
                    }
                }
                catch (Exception exception)
                {
                    writer.WriteComment("Exception in RpgTraceFiles counts management'" + exception.Message + "'");
                }
                writer.WriteEndElement();

                // Closes the Clip element, so DiagSheets and RpgTraceFiles sit inside Clip while
                // Platform and everything after it are direct children of the root.
                writer.WriteEndElement(); //Clip

                //platform node
                writer.WriteStartElement("Platform");
                writer.WriteStartElement("SerialNumber");
                writer.WriteString(this.SerialNumber);
                writer.WriteEndElement();
                writer.WriteStartElement("Model");
                writer.WriteString(this.Model);
                writer.WriteEndElement();
                writer.WriteStartElement("Manufacturer");
                writer.WriteString(this.Manufacturer);
                writer.WriteEndElement();
                writer.WriteEndElement(); //Platform

                //params files
                foreach (ParamsFile paf in ParamsFiles)
                {
                    // One ParamsFile element per entry, in list order. A file that does not exist
                    // leaves the element with its attributes and no content.
                    writer.WriteStartElement("ParamsFile");
                    writer.WriteAttributeString("logicalName", paf.logicalName);
                    writer.WriteAttributeString("path", paf.path);
                    // The mode attribute appears only when mode is non-empty, so an entry with
                    // empty mode is saved without it.
                    if (0 < paf.mode.Length)
                    {
                        writer.WriteAttributeString("mode", paf.mode);
                    }
                    if (File.Exists(paf.path))
                    {
                        try
                        {
                            switch (paf.mode)
                            {
                                case "C":
                                    Trace.WriteLine("mode '" + paf.mode + " for file: " + paf.path + "'");
                                    // Mode 'C' embeds any file, XML or not, as base64 of its
                                    // gzip-compressed bytes.
                                    byte[] uncompressedFileData = System.IO.File.ReadAllBytes(paf.path);
                                    //compress to MemoryStream
                                    System.IO.MemoryStream compressedMemoryStream = new System.IO.MemoryStream();
                                    // Passing leaveOpen true keeps the MemoryStream usable after
                                    // Close. Close must come before the buffer is read so that the
                                    // final compressed block and the gzip trailer are flushed into
                                    // it.
                                    System.IO.Compression.GZipStream z = new System.IO.Compression.GZipStream(compressedMemoryStream, System.IO.Compression.CompressionMode.Compress, true);
                                    z.Write(uncompressedFileData, 0, uncompressedFileData.Length);
                                    z.Close();
                                    //add compressed base64
                                    writer.WriteBase64(compressedMemoryStream.GetBuffer(), 0, (int)compressedMemoryStream.Length);
                                    break;
                                default:
                                    XmlDocument doc = new XmlDocument();
                                    // With no resolver, external DTDs and entities referenced by
                                    // the file are not fetched while loading.
                                    doc.XmlResolver = null;
                                    doc.Load(paf.path);
                                    // The file's top-level nodes are copied as children of
                                    // ParamsFile. WriteRaw does no escaping, so each node goes in
                                    // exactly as its OuterXml renders it.
                                    foreach (XmlNode xmlNode in doc.ChildNodes)
                                    {
                                        if (xmlNode.NodeType == XmlNodeType.XmlDeclaration)
                                        {
                                            //writer does not allow writing XmlDecl here, do it as comment
                                            writer.WriteComment(xmlNode.OuterXml);
                                        }
                                        else 
                                        {
                                            writer.WriteRaw(xmlNode.OuterXml);
                                        }
                                    }
                                    break;
                            }
                        }
                        catch (Exception e)
                        {
                            // Any failure in either mode, such as a file that is not well-formed
                            // XML, falls back to storing the file's text as CDATA.
                            Trace.WriteLine("content will be encoded as CData, exception occured: " + paf.path + ": " + e.Message);
                            writer.WriteCData(File.ReadAllText(paf.path));
                        }
                    }
                    else
                    {
                        Trace.WriteLine("content will be left empty, does not exist: " + paf.path);
                    }
                    writer.WriteEndElement(); //ParamsFile
                }

                //Network configuration node
                writer.WriteStartElement("NetworkConfiguration");
                // Adapters are written in list order; an empty list leaves NetworkConfiguration
                // holding only the two proxy elements.
                foreach (ClipConfiguration.NetworkConfiguration.NetworkAdapter na in NetworkConfigurations.NetworkAdapters)
                {
                    writer.WriteStartElement("NetworkAdapter");

                    writer.WriteStartElement("PnpDeviceId");
                    writer.WriteString(na.PnpDeviceId);
                    writer.WriteEndElement();
                    writer.WriteStartElement("CardName");
                    writer.WriteString(na.CardName);
                    writer.WriteEndElement();
                    writer.WriteStartElement("AdapterType");
                    writer.WriteString(na.AdapterType);
                    writer.WriteEndElement();
                    writer.WriteStartElement("MacAddress");
                    writer.WriteString(na.MacAddress);
                    writer.WriteEndElement();
                    writer.WriteStartElement("DhcpConfiguration");
                    writer.WriteString(na.DhcpConfiguration);
                    writer.WriteEndElement();
                    writer.WriteStartElement("DhcpConfigurationV6");
                    writer.WriteString(na.DhcpConfigurationV6);
                    writer.WriteEndElement();
                    writer.WriteStartElement("IpAddress");
                    writer.WriteString(na.IpAddress);
                    writer.WriteEndElement();
                    writer.WriteStartElement("IpAddressV6");
                    writer.WriteString(na.IpAddressV6);
                    writer.WriteEndElement();
                    writer.WriteStartElement("Gateway");
                    writer.WriteString(na.Gateway);
                    writer.WriteEndElement();
                    writer.WriteStartElement("GatewayV6");
                    writer.WriteString(na.GatewayV6);
                    writer.WriteEndElement();
                    writer.WriteStartElement("DnsConfiguration");
                    writer.WriteString(na.DnsConfiguration);
                    writer.WriteEndElement();
                    writer.WriteStartElement("DnsConfigurationV6");
                    writer.WriteString(na.DnsConfigurationV6);
                    writer.WriteEndElement();
                    writer.WriteStartElement("Dns");
                    writer.WriteString(na.Dns);
                    writer.WriteEndElement();
                    writer.WriteStartElement("DnsV6");
                    writer.WriteString(na.DnsV6);
                    writer.WriteEndElement();

                    writer.WriteEndElement(); //NetworkAdapter
                }

                // The proxy settings are written once, after all adapters, whether or not any
                // adapter exists.
                writer.WriteStartElement("ProxyConfiguration");
                writer.WriteStartElement("AutoDetectConnectionParameters");
                writer.WriteString(NetworkConfigurations.AutoDetectConnectionParameters);
                writer.WriteEndElement();
                writer.WriteStartElement("UseConfigurationScript");
                writer.WriteString(NetworkConfigurations.UseConfigurationScript);
                writer.WriteEndElement();
                writer.WriteStartElement("ConfigurationScriptAddress");
                writer.WriteString(NetworkConfigurations.ConfigurationScriptAddress);
                writer.WriteEndElement();
                writer.WriteEndElement(); //ProxyConfiguration

                writer.WriteStartElement("NetworkProxyServer");
                writer.WriteStartElement("UseProxyForNetworkConnection");
                writer.WriteString(NetworkConfigurations.UseProxyForNetworkConnection);
                writer.WriteEndElement();
                writer.WriteStartElement("ProxyAddresses");
                writer.WriteString(NetworkConfigurations.ProxyAddresses);
                writer.WriteEndElement();
                writer.WriteStartElement("DontUseProxyForLocalConnection");
                writer.WriteString(NetworkConfigurations.DontUseProxyForLocalConnection);
                writer.WriteEndElement();
                writer.WriteEndElement(); //NetworkProxyServer

                // Closes NetworkConfiguration, which is a direct child of the root like Platform
                // and the ParamsFile elements.
                writer.WriteEndElement(); //Network
                
                writer.WriteEndElement(); //root element
                writer.WriteEndDocument();

                writer.Flush();
                writer.Close();
            }

            // Reparsing the written string gives Backup an XmlDocument to send and encrypt.
            return XmlHelper.stringToXml(sw.ToString());
        }
    }
}
