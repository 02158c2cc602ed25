/*
 * Holds the fixed strings the tool shares: command-line flags, the snapshot format version, XPath
 * expressions, result values, the date format, and the log and LCF locations. The path properties
 * compute their value on every read and create the folder they point into.
 */
using System;
using System.IO;

namespace ClipCfgMan
{
    // Class for constants
    static class Constants
    {
        /// <summary>
        /// Written into each snapshot's version attribute by Backup.
        /// </summary>
        public const string ccFileVersion = "12";

        // Parameters
        public const string DerivedMode = "-CreateLCF";
        /// <summary>
        /// Program matches these flags exactly and case-sensitively against a single argument:
        /// -CreateLCF selects derived mode and -Decrypt writes a plain copy of the LCF.
        /// </summary>
        internal const string DecryptMode = "-Decrypt";

        // AES Passphrase
        internal const string Secret = "<AES_PASSPHRASE>";

        /// <summary>
        /// Must match the layout ToXml writes: Clip, then Version, then its text node.
        /// </summary>
        public const string clipVersionXPathLcf = "/ClipConfigurationFile/Clip/Version/text()";
        public const string responseResultXPath = "/ClipConfigurationCommitResponse/Result/text()";
        public const string ResponseResultSuccess = "SUCCESS";
        public const string RequestKeyName = "xml";

        public const string Manual = "Manual";
        public const string Automatic = "Automatic";
        public const string Yes = "Yes";
        public const string No = "No";

        /// <summary>
        /// In a custom format, '/' is replaced by the current culture's date separator, and HH
        /// gives a 24-hour clock.
        /// </summary>
        public const string DateTimeFormat = "yyyy/MM/dd HH:mm:ss";

        // Misc
        private const string allUsersProfileEnvironmentVariable = "%allusersprofile%";
        public static string logFilePath
        {
            get
            {
                return getAppDataFileLocation(@"ClipCfgMan\ClipCfgMan.log");
            }
        }

        public static string lcfFilePath
        {
            get
            {
                return getAppDataFileLocation(@"ClipCfgMan\LCF.xml");
            }
        }

        public static string lcfDecryptedFilePath
        {
            get
            {
                return getAppDataFileLocation(@"ClipCfgMan\LCF-decrypted.xml");
            }
        }
        
        /// <summary>
        /// Expands %allusersprofile%, appends the relative name and creates the containing folder,
        /// so the returned path can be written at once.
        /// </summary>
        private static string getAppDataFileLocation(string fileName)
        {
            string basePath = Environment.ExpandEnvironmentVariables(allUsersProfileEnvironmentVariable);
            string fullPath = Path.Combine(basePath, fileName);
            string dirName = Path.GetDirectoryName(fullPath);
            Directory.CreateDirectory(dirName);
            return fullPath;
        }
    }
}
