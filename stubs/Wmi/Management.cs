// Stand-in for the host's WMI service (System.Management), which Mono leaves unimplemented.
// It answers "SELECT * FROM <class> [WHERE <property> = <value>]" from the instances listed in
// the XML file that the WMI_DATA environment variable names (see README.md). The file is read
// again on every query, so a change to it shows at the next query.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;

namespace System.Management
{
    public class ManagementScope
    {
        internal readonly string m_strNamespace;

        public ManagementScope(string path)
        {
            // "\\.\root\cimv2" and "root\cimv2" name the same namespace.
            m_strNamespace = Regex.Replace(path ?? "", @"^\\\\[^\\]*\\", "");
        }
    }

    public class ObjectQuery
    {
        internal readonly string m_strQuery;

        public ObjectQuery(string query)
        {
            m_strQuery = query;
        }
    }

    public class ManagementObjectSearcher
    {
        private readonly ManagementScope m_scope;
        private readonly ObjectQuery m_query;

        public ManagementObjectSearcher(string query) : this(new ManagementScope(@"root\cimv2"), new ObjectQuery(query)) { }

        public ManagementObjectSearcher(string scope, string query) : this(new ManagementScope(scope), new ObjectQuery(query)) { }

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            m_scope = scope;
            m_query = query;
        }

        public ManagementObjectCollection Get()
        {
            Match m = Regex.Match(m_query.m_strQuery,
                @"^\s*SELECT\s+\*\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*(?:'([^']*)'|""([^""]*)""|(\S+)))?\s*$",
                RegexOptions.IgnoreCase);
            // A query of another form throws ArgumentException here; System.Management reports an
            // unparsable query as a ManagementException ("Invalid query").
            if (!m.Success) throw new ArgumentException("Invalid query: " + m_query.m_strQuery);

            List<ManagementObject> instances = ManagementObject.ReadInstances(m_scope.m_strNamespace, m.Groups[1].Value);
            if (m.Groups[2].Success)
            {
                string strValue = m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Success ? m.Groups[4].Value : m.Groups[5].Value;
                instances = instances.Where(o => o.Properties.Any(p => string.Equals(p.Name, m.Groups[2].Value, StringComparison.OrdinalIgnoreCase)
                    && p.Value != null && string.Equals(Convert.ToString(p.Value, CultureInfo.InvariantCulture), strValue, StringComparison.OrdinalIgnoreCase))).ToList();
            }
            return new ManagementObjectCollection(instances);
        }
    }

    public class ManagementClass
    {
        private readonly string m_strClassName;

        public ManagementClass(string className)
        {
            m_strClassName = className;
        }

        public ManagementObjectCollection GetInstances()
        {
            return new ManagementObjectCollection(ManagementObject.ReadInstances(@"root\cimv2", m_strClassName));
        }
    }

    /// <summary>
    /// Unlike System.Management's ManagementObjectCollection, this one is not IDisposable and
    /// offers only Count and enumeration.
    /// </summary>
    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> m_instances;

        internal ManagementObjectCollection(List<ManagementObject> instances)
        {
            m_instances = instances;
        }

        public int Count
        {
            get { return m_instances.Count; }
        }

        public IEnumerator GetEnumerator()
        {
            return m_instances.GetEnumerator();
        }
    }

    public class PropertyData
    {
        public string Name { get; internal set; }
        public object Value { get; internal set; }
    }

    public class PropertyDataCollection : List<PropertyData>
    {
        public PropertyData this[string propertyName]
        {
            get
            {
                PropertyData p = this.FirstOrDefault(d => string.Equals(d.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                // A missing property throws ArgumentException here, where System.Management throws
                // ManagementException ("Not found").
                if (p == null) throw new ArgumentException("Not found", propertyName);
                return p;
            }
        }
    }

    public class ManagementBaseObject
    {
        public PropertyDataCollection Properties { get; } = new PropertyDataCollection();

        public object this[string propertyName]
        {
            get { return Properties[propertyName].Value; }
        }

        public object GetPropertyValue(string propertyName)
        {
            return this[propertyName];
        }
    }

    public class ManagementObject : ManagementBaseObject
    {
        /// <summary>
        /// Reads the instances of one class in one namespace from the file named by WMI_DATA:
        /// &lt;Instance Class="..." [Namespace="root\wmi"]&gt; holding &lt;Property Name="..."
        /// [Type="..."]&gt; elements; arrays hold one &lt;Item&gt; per element.
        /// </summary>
        internal static List<ManagementObject> ReadInstances(string strNamespace, string strClass)
        {
            List<ManagementObject> instances = new List<ManagementObject>();
            string strDataFile = Environment.GetEnvironmentVariable("WMI_DATA");
            if (string.IsNullOrEmpty(strDataFile)) return instances;

            XmlDocument doc = new XmlDocument();
            doc.Load(strDataFile);
            foreach (XmlElement instance in doc.SelectNodes("//Instance"))
            {
                string strInstanceNamespace = instance.HasAttribute("Namespace") ? instance.GetAttribute("Namespace") : @"root\cimv2";
                if (!string.Equals(instance.GetAttribute("Class"), strClass, StringComparison.OrdinalIgnoreCase)
                    || !string.Equals(strInstanceNamespace, strNamespace, StringComparison.OrdinalIgnoreCase)) continue;

                ManagementObject obj = new ManagementObject();
                foreach (XmlElement property in instance.SelectNodes("Property"))
                {
                    obj.Properties.Add(new PropertyData { Name = property.GetAttribute("Name"), Value = ReadValue(property) });
                }
                instances.Add(obj);
            }
            return instances;
        }

        private static object ReadValue(XmlElement property)
        {
            string strType = property.HasAttribute("Type") ? property.GetAttribute("Type") : "string";
            if (strType.EndsWith("[]"))
            {
                string strItemType = strType.Substring(0, strType.Length - 2);
                XmlNodeList items = property.SelectNodes("Item");
                Array values = Array.CreateInstance(ToType(strItemType), items.Count);
                for (int i = 0; i < items.Count; i++) values.SetValue(Convert.ChangeType(items[i].InnerText, ToType(strItemType), CultureInfo.InvariantCulture), i);
                return values;
            }
            return Convert.ChangeType(property.InnerText, ToType(strType), CultureInfo.InvariantCulture);
        }

        private static Type ToType(string strType)
        {
            switch (strType.ToLowerInvariant())
            {
                case "boolean": return typeof(bool);
                case "uint8": return typeof(byte);
                case "uint16": return typeof(ushort);
                case "uint32": return typeof(uint);
                case "uint64": return typeof(ulong);
                case "sint32": return typeof(int);
                case "sint64": return typeof(long);
                default: return typeof(string);
            }
        }
    }
}
