/*
 * Exposes application settings from the configuration file's appSettings section, plus its
 * "Default" connection string, as static properties. Most properties read their key on first
 * access and keep the result in a private static field, so later reads skip the lookup. A null
 * field means the key has not been read yet, so a key missing from the file is looked up again on
 * every access and still returns null. The analytics flag parses its text once into a bool.
 * RunSchedule is read fresh each time and never stored. Numeric-sounding settings come back as
 * strings for callers to convert.
 */
using System.Configuration;

namespace RENTADEX.Configuration
{
    /// <summary>
    /// Every member is static, so a loaded value is shared by all callers in the application domain
    /// and is never reset or refreshed afterwards.
    /// </summary>
    public class AppSettingsBase
    {
        /// <summary>
        /// Cache fields for the properties below; each one stays null until its property reads a
        /// non-null value from configuration.
        /// </summary>
        private static string _ApplicationName;
        private static string _LogName;
        private static string _LogFileName;

        /// <summary>
        /// Starts as an empty string rather than null because the getter tests Length. Once it
        /// holds the configuration text or the non-empty marker below, the flag is not parsed
        /// again.
        /// </summary>
        private static string _EnableGoogleAnalyticsText = string.Empty;
        private static bool _EnableGoogleAnalytics;
        private static string _GoogleAnalyticsID;

        private static string _UnauthorizedAccessPageURL;

        private static string _FileUploadLocation;
        private static string _ProcessedFileLocation;
        private static string _DownloadURL;
        private static string _DownloadTestURL;
        private static string _GRTG_ProjectTemplate;
        private static string _PublicDownloadLocation;

        private static string _DBConnectionString;

        private static string _NoReplyEmail;
        private static string _PageTitlePrefix;
        private static string _SiteURL;
        private static string _SMTPServer;
        private static string _TechSupportEmail;
        private static string _ProductSupportEmail;

        /// <summary>
        /// Kept as raw text, like the frequency setting below. Nothing is parsed here, so a
        /// malformed number only fails where a caller converts it.
        /// </summary>
        private static string _MinimumTimeBetweenCallsToServiceFunctionInMinutes;

        private static string _ServiceRunFrequencyInMinutes;
        public static string ApplicationName
        {
            get
            {
                if (_ApplicationName == null) _ApplicationName = ConfigurationManager.AppSettings["ApplicationName"];
                return _ApplicationName;
            }
        }
        public static string LogName
        {
            get
            {
                if (_LogName == null) _LogName = ConfigurationManager.AppSettings["LogName"];
                return _LogName;
            }
        }
        public static string LogFileName
        {
            get
            {
                if (_LogFileName == null) _LogFileName = ConfigurationManager.AppSettings["LogFileName"];
                return _LogFileName;
            }
        }

        public static bool EnableGoogleAnalytics
        {
            get
            {
                // Empty text means the setting has not been loaded. If the configured value is
                // itself an empty string, the text stays empty, so the lookup and the parse run
                // again on every call.
                if (_EnableGoogleAnalyticsText.Length == 0)
                {
                    _EnableGoogleAnalyticsText = ConfigurationManager.AppSettings["EnableGoogleAnalytics"];
                    if (_EnableGoogleAnalyticsText == null)
                    {
                        // The non-empty marker stops later calls from looking up the missing key
                        // again, and the flag stays false.
                        _EnableGoogleAnalyticsText = "not in web.config";
                        _EnableGoogleAnalytics = false;
                    }
                    else
                    {
                        // bool.Parse accepts only "true" or "false", ignoring case and surrounding
                        // spaces, and throws FormatException for anything else. The text is stored
                        // before the parse, so after such a throw later calls skip this block and
                        // return false: "yes" throws once and then reads as false.
                        _EnableGoogleAnalytics = bool.Parse(_EnableGoogleAnalyticsText);
                    }
                }
                return _EnableGoogleAnalytics;
            }
        }

        public static string GoogleAnalyticsID
        {
            get
            {
                if (_GoogleAnalyticsID == null) _GoogleAnalyticsID = ConfigurationManager.AppSettings["GoogleAnalyticsID"];
                return _GoogleAnalyticsID;
            }
        }

        public static string UnauthorizedAccessPageURL
        {
            get
            {
                if (_UnauthorizedAccessPageURL == null) _UnauthorizedAccessPageURL = ConfigurationManager.AppSettings["UnauthorizedAccessPageURL"];
                return _UnauthorizedAccessPageURL;
            }
        }

        public static string FileUploadLocation
        {
            get
            {
                if (_FileUploadLocation == null) _FileUploadLocation = ConfigurationManager.AppSettings["FileUploadLocation"];
                return _FileUploadLocation;
            }
        }

        public static string ProcessedFileLocation
        {
            get
            {
                if (_ProcessedFileLocation == null) _ProcessedFileLocation = ConfigurationManager.AppSettings["ProcessedFileLocation"];
                return _ProcessedFileLocation;
            }
        }

        public static string DownloadURL
        {
            get
            {
                if (_DownloadURL == null) _DownloadURL = ConfigurationManager.AppSettings["DownloadURL"];
                return _DownloadURL;
            }
        }

        public static string DownloadTestURL
        {
            get
            {
                if (_DownloadTestURL == null) _DownloadTestURL = ConfigurationManager.AppSettings["DownloadTestURL"];
                return _DownloadTestURL;
            }
        }

        public static string GRTG_ProjectTemplate
        {
            get
            {
                if (_GRTG_ProjectTemplate == null) _GRTG_ProjectTemplate = ConfigurationManager.AppSettings["GRTG_ProjectTemplate"];
                return _GRTG_ProjectTemplate;
            }
        }

        public static string PublicDownloadLocation
        {
            get
            {
                if (_PublicDownloadLocation == null) _PublicDownloadLocation = ConfigurationManager.AppSettings["PublicDownloadLocation"];
                return _PublicDownloadLocation;
            }
        }

        public static string DBConnectionString
        {
            get
            {
                if (_DBConnectionString == null)
                {
                    // Reads the connection string named "Default". If no such entry exists, the
                    // collection yields null and this line throws NullReferenceException. Nothing
                    // is cached in that case, so each access tries again.
                    _DBConnectionString = ConfigurationManager.ConnectionStrings["Default"].ConnectionString;
                }
                return _DBConnectionString;
            }
        }

        public static string NoReplyEmail
        {
            get
            {
                // The key is "EmailNoReply", not the property name; the SMTP server below likewise
                // reads the key "smtp".
                if (_NoReplyEmail == null) _NoReplyEmail = ConfigurationManager.AppSettings["EmailNoReply"];
                return _NoReplyEmail;
            }
        }

        public static string PageTitlePrefix
        {
            get
            {
                if (_PageTitlePrefix == null) _PageTitlePrefix = ConfigurationManager.AppSettings["PageTitlePrefix"];
                return _PageTitlePrefix;
            }
        }

        public static string SiteURL
        {
            get
            {
                if (_SiteURL == null) _SiteURL = ConfigurationManager.AppSettings["SiteURL"];
                return _SiteURL;
            }
        }

        public static string SMTPServer
        {
            get
            {
                if (_SMTPServer == null) _SMTPServer = ConfigurationManager.AppSettings["smtp"];
                return _SMTPServer;
            }
        }

        public static string TechSupportEmail
        {
            get
            {
                if (_TechSupportEmail == null) _TechSupportEmail = ConfigurationManager.AppSettings["TechSupportEmail"];
                return _TechSupportEmail;
            }
        }

        public static string ProductSupportEmail
        {
            get
            {
                if (_ProductSupportEmail == null) _ProductSupportEmail = ConfigurationManager.AppSettings["ProductSupportEmail"];
                return _ProductSupportEmail;
            }
        }

        public static string MinimumTimeBetweenCallsToServiceFunctionInMinutes
        {
            get
            {
                if (_MinimumTimeBetweenCallsToServiceFunctionInMinutes == null) _MinimumTimeBetweenCallsToServiceFunctionInMinutes = ConfigurationManager.AppSettings["MinimumTimeBetweenCallsToServiceFunctionInMinutes"];
                return _MinimumTimeBetweenCallsToServiceFunctionInMinutes;
            }
        }

        public static string ServiceRunFrequencyInMinutes
        {
            get
            {
                if (_ServiceRunFrequencyInMinutes == null) _ServiceRunFrequencyInMinutes = ConfigurationManager.AppSettings["ServiceRunFrequencyInMinutes"];
                return _ServiceRunFrequencyInMinutes;
            }
        }

        public static string RunSchedule
        {
            get
            {
                // Unlike the other settings, this one is not stored in a field, so every access
                // goes back to ConfigurationManager.
                return ConfigurationManager.AppSettings["RunSchedule"];
            }
        }
    }
}
