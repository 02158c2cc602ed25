/*
 * Holds static helpers that convert XML between strings and documents, validate an XML string
 * against an XSD string, and read one value by XPath. None of these methods throw: they trace the
 * error and return an empty string, null or false. Schema validation shares the static xmlErrors
 * list with XmlValidationHandler. The handler adds messages while the validating reader runs, and
 * validateXmlWithXsd reports success only when the list is empty at the end.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Management;
using System.Security.AccessControl;
using System.ServiceProcess;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Xml.XPath;

namespace ClipCfgMan
{
    class XmlHelper
    {
        /// <summary>
        /// Writes the document with indentation, and the XML declaration says UTF-8 because
        /// StringWriterWithEncoding reports that encoding. A null document or a writer error is
        /// caught, and the method returns an empty string.
        /// </summary>
        static public string xmlToString(XmlDocument data)
        {
            Trace.WriteLine("Begin xmlToString");
            string result = string.Empty;
            try
            {
                using (StringWriterWithEncoding sw = new StringWriterWithEncoding(Encoding.UTF8))
                {
                    XmlWriterSettings xmlsettings = new XmlWriterSettings();
                    xmlsettings.Indent = true;
                    using (XmlWriter w = XmlWriter.Create(sw, xmlsettings))
                    {
                        data.WriteTo(w);
                        w.Flush();
                        // The text is read after Flush so that output still held in the writer's
                        // buffer is included.
                        result = sw.GetStringBuilder().ToString();
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR in converting xml document to string: " + e.Message);
            }
            return result;
        }

        static public XmlDocument stringToXml(string xmlString)
        {
            Trace.WriteLine("Begin stringToXml");
            XmlDocument doc = new XmlDocument();
            // With no resolver, loading does not fetch external DTDs or entities.
            doc.XmlResolver = null;
            try
            {
                doc.LoadXml(xmlString);
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR in xml: " + e.Message);
                // Malformed input gives null rather than an exception, so callers must check for
                // null.
                return null;
            }
            return doc;
        }

        /// <summary>
        /// Shared between validateXmlWithXsd and XmlValidationHandler, and cleared before each
        /// validating read.
        /// </summary>
        static List<string> xmlErrors = new List<string>();

        static public bool validateXmlWithXsd(string XmlSource, string XsdSource)
        {
            Trace.WriteLine("Begin validateXmlWithXsd");
            try
            {
                // validation with specified XML Schema (XSD)
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                // Loading first checks that the XML is well formed. Malformed XML throws here, the
                // catch records it as an error, and the method returns false.
                xmlDoc.LoadXml(XmlSource);

                // Read the given XSD.
                XmlSchema schema = XmlSchema.Read(XmlReader.Create(new StringReader(XsdSource)), XmlValidationHandler);

                // Set the validation settings.
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.CloseInput = true;
                settings.ValidationEventHandler += XmlValidationHandler;
                settings.ValidationType = ValidationType.Schema;
                settings.Schemas.Add(schema);
                // Because warnings are reported too, the handler records them, so a warning also
                // fails validation.
                settings.ValidationFlags = XmlSchemaValidationFlags.ProcessInlineSchema
                    | XmlSchemaValidationFlags.ProcessSchemaLocation
                    | XmlSchemaValidationFlags.ReportValidationWarnings
                    | XmlSchemaValidationFlags.ProcessIdentityConstraints;

                // Create the XmlReader object with given settings.
                StringReader strReader = new StringReader(XmlSource);
                xmlErrors.Clear();
                // Validation happens while the document is read, so the reader is read to the end
                // to raise every validation event.
                using (XmlReader xmlReader = XmlReader.Create(strReader, settings))
                {
                    while (xmlReader.Read()) ;
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine("Error validating xml: " + e.Message);
                xmlErrors.Add(e.Message);
            }
            return 0 == xmlErrors.Count;
        }

        /// <summary>
        /// Records both errors and warnings with the line and position they came from. Any entry in
        /// the list makes validateXmlWithXsd return false.
        /// </summary>
        static private void XmlValidationHandler(object sender, ValidationEventArgs e)
        {
            if (e.Severity == XmlSeverityType.Error
                || e.Severity == XmlSeverityType.Warning)
            {
                string msg = String.Format("Xml problem in line: {0}, position: {1} \"{2}\"",
                    e.Exception.LineNumber, e.Exception.LinePosition, e.Exception.Message);
                xmlErrors.Add(msg);
                Trace.WriteLine(msg);
            }
        }

        /// <summary>
        /// Returns XmlNode.Value, which is null for element nodes. The XPath should therefore
        /// select a text or attribute node, for example one ending in text() or in an @ attribute.
        /// </summary>
        static public string readXmlValue(string xmlString, string xmlXPath)
        {
            Trace.WriteLine("Begin readXmlValue "+xmlXPath);
            try
            {
                // stringToXml returns null for malformed XML, and the following SelectSingleNode
                // then throws. The catch turns that into an empty string.
                XmlDocument doc = stringToXml(xmlString);
                XmlNode xNode = doc.SelectSingleNode(xmlXPath);
                if (null == xNode)
                {
                    Trace.WriteLine(String.Format("ERROR reading location {0} from xml {1}", xmlXPath, xmlString));
                    return String.Empty;
                }
                return xNode.Value;
            }
            catch (Exception e)
            {
                Trace.WriteLine("ERROR in readXmlValue : " + e.Message);
            }
            return String.Empty;
        }

        /// <summary>
        /// StringWriter reports UTF-16 by default. This subclass reports the encoding given to it
        /// instead, so an XmlWriter built on it declares that encoding.
        /// </summary>
        public sealed class StringWriterWithEncoding : StringWriter
        {
            private readonly Encoding encoding;

            public StringWriterWithEncoding(Encoding encoding)
            {
                this.encoding = encoding;
            }

            public override Encoding Encoding
            {
                get { return encoding; }
            }
        }
    }
}
