// Stand-in for WMI (System.Management) on Linux: only the members the suite calls.
// "Select ... from Class" is answered from the machine-description file named by the
// environment variable WMI_MACHINE (sections [Class], lines Property=Value; a property
// written Name:short[]=1,2 is a short array). Win32_Process instances come from /proc.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message) { }
    }

    public class ObjectQuery
    {
        public ObjectQuery(string query) { QueryString = query; }
        public string QueryString { get; set; }
    }

    public class ManagementScope
    {
        /// <summary>
        /// The path is ignored: every query reads the same description file, whatever namespace the
        /// scope names.
        /// </summary>
        public ManagementScope(string path) { }
    }

    public class ManagementPath
    {
        public ManagementPath(string path) { Path = path; }
        public string Path { get; set; }
    }

    public class ObjectGetOptions { }

    public class PropertyData
    {
        internal PropertyData(object value) { Value = value; }
        public object Value { get; set; }
    }

    public class PropertyDataCollection
    {
        private readonly Dictionary<string, object> values;
        internal PropertyDataCollection(Dictionary<string, object> values) { this.values = values; }
        public PropertyData this[string name]
        {
            get
            {
                object v;
                if (!values.TryGetValue(name, out v)) throw new ManagementException("Not found");
                return new PropertyData(v);
            }
        }
    }

    public class ManagementObject : IDisposable
    {
        private Dictionary<string, object> values;
        private readonly string path;

        internal ManagementObject(Dictionary<string, object> values) { this.values = values; }
        public ManagementObject(string path) { this.path = path; }
        public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options) { this.path = path.Path; }

        public void Get()
        {
            Match process = Regex.Match(path, @"^win32_process\.handle='(\d+)'$", RegexOptions.IgnoreCase);
            if (process.Success)
            {
                string stat = "/proc/" + process.Groups[1].Value + "/stat";
                if (!File.Exists(stat)) throw new ManagementException("Not found");
                string text = File.ReadAllText(stat);
                // Only ProcessId and ParentProcessId are filled, unlike WMI's full Win32_Process.
                // After the last ')' and its space come the state field and then the parent id, so
                // rest[1] is the parent.
                string[] rest = text.Substring(text.LastIndexOf(')') + 2).Split(' ');
                values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                values["ProcessId"] = uint.Parse(process.Groups[1].Value);
                values["ParentProcessId"] = uint.Parse(rest[1]);
                return;
            }
            // The class name is whatever comes before the first '.' or '='. Any key value in the
            // path is ignored, and the first instance in the file is returned rather than the one
            // the path names.
            List<Dictionary<string, object>> found = Machine.Instances(path.Split('=', '.')[0]);
            if (found.Count == 0) throw new ManagementException("Not found");
            values = found[0];
        }

        public object this[string name]
        {
            get
            {
                if (values == null) Get();
                object v;
                if (!values.TryGetValue(name, out v)) throw new ManagementException("Not found");
                return v;
            }
        }

        public PropertyDataCollection Properties
        {
            get { if (values == null) Get(); return new PropertyDataCollection(values); }
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> items;
        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }
        public int Count { get { return items.Count; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
        public void Dispose() { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly string query;

        public ManagementObjectSearcher(string query) { this.query = query; }
        public ManagementObjectSearcher(string scope, string query) { this.query = query; }
        public ManagementObjectSearcher(ObjectQuery query) { this.query = query.QueryString; }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) { this.query = query.QueryString; }

        public ManagementObjectCollection Get()
        {
            // Only the class after "from" is used. Selected properties and any where clause are
            // ignored, so every instance of that class is returned, where WMI would filter them.
            Match m = Regex.Match(query, @"\bfrom\s+(\w+)", RegexOptions.IgnoreCase);
            if (!m.Success) throw new ManagementException("Invalid query");
            List<ManagementObject> items = new List<ManagementObject>();
            foreach (Dictionary<string, object> values in Machine.Instances(m.Groups[1].Value))
                items.Add(new ManagementObject(values));
            return new ManagementObjectCollection(items);
        }

        public void Dispose() { }
    }

    internal static class Machine
    {
        // Every [Class] section of the description is one instance of that class.
        internal static List<Dictionary<string, object>> Instances(string className)
        {
            List<Dictionary<string, object>> result = new List<Dictionary<string, object>>();
            string file = Environment.GetEnvironmentVariable("WMI_MACHINE");
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return result;
            Dictionary<string, object> current = null;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                if (line.StartsWith("["))
                {
                    current = null;
                    if (string.Equals(line.Trim('[', ']'), className, StringComparison.OrdinalIgnoreCase))
                    {
                        current = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        result.Add(current);
                    }
                    continue;
                }
                int eq = line.IndexOf('=');
                if (current == null || eq < 0) continue;
                string name = line.Substring(0, eq);
                string value = line.Substring(eq + 1);
                if (name.EndsWith(":short[]"))
                    current[name.Substring(0, name.Length - 8)] = Array.ConvertAll(value.Split(','), short.Parse);
                else
                    current[name] = value;
            }
            return result;
        }
    }
}
