/*
 * Reads and writes settings in an XML configuration file located by a relative path, which
 * resolves against the process's current directory. Every getter and setter first calls
 * getConfigFile, so the file is reloaded from disk on each call, and a value saved by
 * setConfigData is seen by the next read. Values sit in a value attribute of nodes chosen by
 * XPath. General settings live under GeneralData, and language names are mapped through the name
 * and mapped attributes of Language nodes. Most failures are reported by a false return plus a log
 * line rather than by an exception.
 */
using System;
using System.Linq;
using System.Xml;
using System.IO;

namespace SatisfactionSurvey
{
    class ParseConfigFile
    {
        /// <summary>
        /// Get the default xml configuration file
        /// </summary>
        public bool getConfigFile(out XmlDocument xmlConfigFile)
        {  
            Program.LogMessageToFile("[ManageConfigFile::getConfigFile()] Method started");
            // The out document is created before loading, so callers receive a non-null document
            // even when false is returned.
            xmlConfigFile = new XmlDocument();
            try
            {
                // A missing file, an unreadable file and malformed XML all throw here, and each
                // becomes a false return.
                xmlConfigFile.Load(@"..\..\Config\ConfigSatisfationSurvey.xml");
            }
            catch (Exception e)
            {
                Program.LogMessageToFile("[ManageConfigFile::getConfigFile()] Cannot get the Survey Config File. Exception: " + e.Message);
                return false;
            }
            return true;
        }

 
        /// <summary>
        /// Get a configuration data from a config XML file
        /// </summary>
        public bool getConfigData(string strNode, out string strValue)
        {
            Program.LogMessageToFile("[ManageConfigFile::getConfigData()] Method started");
            // Cleared first so callers see an empty string on every false path.
            strValue = ""; 
            XmlDocument xmlMessage;

            if (!getConfigFile(out xmlMessage)) 
            { 
                return false; 
            }

            if (xmlMessage.HasChildNodes)
            {
                // SelectSingleNode takes the first match in document order; a path such as
                // //GeneralData//StartDate matches that element at any depth below any GeneralData
                // element.
                XmlNode nodeConfigFile = xmlMessage.SelectSingleNode(strNode);

                if (nodeConfigFile != null)
                {
                    // An empty value attribute still returns true here, so callers such as
                    // getGeneralData check for an empty string themselves.
                    strValue = nodeConfigFile.Attributes["value"].Value;
                    Program.LogMessageToFile("[ManageConfigFile::getConfigData()] The value from config file '" + strValue + "' has been successful read");
                    return true;
                }
                Program.LogMessageToFile("[ManageConfigFile::getConfigData()] Null value for the node from config file");
                return false;
            }
            Program.LogMessageToFile("[ManageConfigFile::getConfigData()] Bad structure of the config file");
            return false;
        }
 
        /// <summary>
        /// Get a mapped configuration data from an XML file
        /// </summary>
        public bool getConfigData(string strNode, string strName, out string strMapped)
        {
            Program.LogMessageToFile("[ManageConfigFile::getConfigData()] Method started");
            strMapped = "";
            XmlDocument xmlMessage;

            if (!getConfigFile(out xmlMessage))
            {
                return false;
            }

            if (xmlMessage.HasChildNodes)
            {
                // Adds a predicate on the name attribute. For example, strNode
                // //SupportedLanguages//Language with strName en gives
                // //SupportedLanguages//Language[@name='en']; a null strName concatenates as empty
                // and gives [@name=''].
                string strExtractedNode = strNode + "[@name='" + strName + "']";
                XmlNodeList nodes = xmlMessage.SelectNodes(strExtractedNode);
                // When several nodes share the name, each one overwrites strMapped, so the last
                // match in document order wins.
                foreach (XmlNode node in nodes)
                {
                    strMapped = node.Attributes["mapped"].Value;
                }
            }
           
            // True is returned even when nothing matched and strMapped is still empty, so callers
            // must treat an empty result as not found, as getLanguage does.
            return true;
        }


        /// <summary>
        /// Set a configuration data for XML file
        /// </summary>
        public bool setConfigData(string strNode, string strValue)
        {
            Program.LogMessageToFile("[ManageConfigFile::setConfigData()] Method started");
            try
            {
                XmlDocument xmlMessage;
                if (!getConfigFile(out xmlMessage))
                {
                    return false;
                }
                XmlNode nodeConfigNode = xmlMessage.SelectSingleNode(strNode);
                // Writes the first attribute by position, not by name, so the target node's first
                // attribute must be the one that holds the value. A missing node throws here and
                // ends in the catch, returning false.
                nodeConfigNode.Attributes[0].Value = strValue;
                // The whole reloaded document is written back to the same path it was read from,
                // replacing the file.
                xmlMessage.Save(@"..\..\Config\ConfigSatisfationSurvey.xml");
                return true;
            }
            catch (Exception e)
            {
                Program.LogMessageToFile("[ManageConfigFile::setConfigData()] Exception in setting config data: " + e.Message);
                return false;
            }
        }
        
 
        /// <summary>
        /// Get the general data from the config file
        /// </summary>
        public bool getGeneralData(string strTagValue, out string strGeneraldata)
        {   
            Program.LogMessageToFile("[ManageConfigFile::getGeneralData()] Method started");
            strGeneraldata = "";
            // Prefixes the tag with //GeneralData// so callers pass only the element name, e.g.
            // StartDate becomes //GeneralData//StartDate; an empty value counts as failure.
            bool bRetVal = getConfigData("//GeneralData//" + strTagValue, out strGeneraldata);
            if (!bRetVal || strGeneraldata == "")
            {
                Program.LogMessageToFile("[ManageConfigFile::getGeneralData()] Cannot get " + strTagValue + " value from Survey Config File");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Set the general data from the config file
        /// </summary>
        public bool setGeneralData(string strTagValue, string strValue)
        {
            Program.LogMessageToFile("[ManageConfigFile::setGeneralData()] Method started");
            bool bRetVal = setConfigData("//GeneralData//" + strTagValue, strValue);
            if (!bRetVal)
            {
                Program.LogMessageToFile("[ManageConfigFile::setGeneralData()] Cannot set " + strTagValue + " from Survey Config File");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Get the supported language, mapped, from XML file
        /// </summary>
        public bool getLanguage(string strNameLanguage, out string strMappedLanguage)
        {   
           Program.LogMessageToFile("[ManageConfigFile::getLanguage()] Method started");
           strMappedLanguage = "";
           // Looks up the Language node whose name attribute equals the given language and returns
           // its mapped attribute.
           bool bRetVal = getConfigData("//SupportedLanguages//Language", strNameLanguage, out strMappedLanguage);
           if(!bRetVal || strMappedLanguage == "")
           {
               Program.LogMessageToFile("[ManageConfigFile::getLanguage()] The language is not supported in Survey Config File");
               return false;
           }

           if (strMappedLanguage == "")
           {
               Program.LogMessageToFile("[ManageConfigFile::getLanguage()] The language is not mapped in Survey Config File");
               return false;
           }

           return true;
        }
 
    }
}
