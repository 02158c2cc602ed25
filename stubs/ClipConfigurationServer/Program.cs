// Stand-in for the configuration upload server that ClipCfgMan posts to, which can't be had. It
// listens on localhost (port and storage folder from its arguments), takes the POSTed form field
// "xml", stores a ClipConfigurationFile under its Platform/SerialNumber and answers a
// ClipConfigurationCommitResponse whose Result is SUCCESS; anything else gets another Result.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Xml;

namespace ClipConfigurationServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.WriteLine("usage: ClipConfigurationServer.exe PORT STORAGE_FOLDER");
                return 2;
            }
            Directory.CreateDirectory(args[1]);
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://localhost:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("Listening on http://localhost:{0}/, storing in {1}", args[0], args[1]);

            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                string result = Commit(HttpUtility.ParseQueryString(body)["xml"], args[1]);
                Console.WriteLine("{0} {1}: {2}", context.Request.HttpMethod, context.Request.Url, result);

                byte[] answer = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><ClipConfigurationCommitResponse xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><Result>"
                    + result + "</Result></ClipConfigurationCommitResponse>");
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.OutputStream.Write(answer, 0, answer.Length);
                context.Response.Close();
            }
        }

        private static string Commit(string xml, string folder)
        {
            if (string.IsNullOrEmpty(xml)) return "NO_CONFIGURATION";
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(xml);
            }
            catch (XmlException)
            {
                return "INVALID_XML";
            }
            XmlNode serialNumber = doc.SelectSingleNode("/ClipConfigurationFile/Platform/SerialNumber");
            if (serialNumber == null || serialNumber.InnerText.Trim().Length == 0) return "NO_SERIAL_NUMBER";

            doc.Save(Path.Combine(folder, Path.GetFileName(serialNumber.InnerText.Trim()) + ".xml"));
            return "SUCCESS";
        }
    }
}
