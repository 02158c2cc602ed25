using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace StatusNotification
{
    /// <summary>
    /// Gives the dialog's texts by key in one language, read from StatusNotificationTranslation.xml
    /// beside the program.
    /// </summary>
    public class TextTranslator
    {
        public static readonly TextTranslator Instance = new TextTranslator();

        private readonly Dictionary<string, string> m_translations = new Dictionary<string, string>();

        /// <summary>
        /// Loads the texts of the language; false when the file or the language can't be read, and
        /// no text is then known.
        /// </summary>
        public bool getLanguageTranslations(string strLanguage)
        {
            m_translations.Clear();
            try
            {
                XmlDocument xmlTranslationFile = new XmlDocument();
                xmlTranslationFile.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StatusNotificationTranslation.xml"));
                XmlNode languageNode = xmlTranslationFile.DocumentElement.SelectSingleNode(strLanguage);
                if (languageNode == null)
                {
                    CLIPStatusNotification.LogMessageToFile("[TextTranslator::getLanguageTranslations()] The language '" + strLanguage + "' is not in the translation file");
                    return false;
                }
                foreach (XmlElement text in languageNode.SelectNodes("*"))
                {
                    m_translations[text.Name] = text.GetAttribute("value");
                }
            }
            catch (Exception e)
            {
                CLIPStatusNotification.LogMessageToFile("[TextTranslator::getLanguageTranslations()] Cannot read the translations of '" + strLanguage + "'. Exception: " + e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// The text of the key in the loaded language, or the key itself when it has none.
        /// </summary>
        public string getTranslation(string strKey)
        {
            string strText;
            return m_translations.TryGetValue(strKey, out strText) ? strText : strKey;
        }
    }
}
