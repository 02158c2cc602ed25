/*
 * Posts an XML payload as a form field to a URL and reports whether the server answered with a
 * success result. The payload goes out through the system proxy with the current user's
 * credentials. The response must pass validation against the ClipConfigurationCommitResponse
 * schema resource before its result value is read through XmlHelper. Failures return false and are
 * traced rather than thrown, whether they come from serialisation, the network, schema validation
 * or an unexpected result.
 */
using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO.Compression;
using System.Management;
using System.Net;
using System.Security.AccessControl;
using System.ServiceProcess;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Xml.XPath;

namespace ClipCfgMan
{
    class RemoteBackup
    {
        /// <summary>
        /// Serialises the document to indented UTF-8 text first. An empty string means
        /// serialisation failed, because xmlToString returns empty on any exception.
        /// </summary>
        static public bool sendRequest(string url, XmlDocument data)
        {
            Trace.WriteLine("Begin RemoteBackup.sendRequest");
            string xmlString = XmlHelper.xmlToString(data);
            if (String.IsNullOrEmpty(xmlString))
            {
                Trace.WriteLine("ERROR: nothing to send");
                return false;
            }
            return sendRequest(url, xmlString);
        }

        static public bool sendRequest(string url, string xmlString)
        {
            Trace.WriteLine("Begin sendRequest");
            // Stops the POST from waiting for an HTTP 100-Continue reply before it sends the body.
            ServicePointManager.Expect100Continue = false;
            IWebProxy proxy = WebRequest.GetSystemWebProxy();
            proxy.Credentials = CredentialCache.DefaultNetworkCredentials;

            // send xml to the server
            using (WebClient client = new WebClient())
            {
                client.UseDefaultCredentials = true;
                client.Proxy = proxy;
                NameValueCollection reqparm = new NameValueCollection();
                // The XML travels as a single form field named by Constants.RequestKeyName. A null
                // method makes UploadValues send a form-encoded POST.
                reqparm.Add(Constants.RequestKeyName, xmlString);
                byte[] responseBytes = new byte[0];
                try
                {
                    // Any exception here, including an HTTP error status, makes the method return
                    // false.
                    responseBytes = client.UploadValues(url, null, reqparm);
                }
                catch (Exception e)
                {
                    Trace.WriteLine("ERROR sending the request: " + e.Message);
                    return false;
                }
                string responseStr = Encoding.UTF8.GetString(responseBytes, 0, responseBytes.Length);
                Trace.WriteLine("response = " + responseStr);
                if (true == XmlHelper.validateXmlWithXsd(responseStr, Properties.Resources.ClipConfigurationCommitResponse))
                {
                    Trace.WriteLine("Response is valid");
                }
                else
                {
                    Trace.WriteLine("Response is invalid");
                    return false;
                }
                // readXmlValue returns an empty string when the node is missing, and an empty
                // string never matches the success value.
                string result = XmlHelper.readXmlValue(responseStr, Constants.responseResultXPath);
                Trace.WriteLine("Received response has value " + result);
                // Returns true only when the result text compares equal to
                // Constants.ResponseResultSuccess.
                if (0 == Constants.ResponseResultSuccess.CompareTo(result))
                {
                    return true;
                }
                return false;
            }
        }
    }
}
