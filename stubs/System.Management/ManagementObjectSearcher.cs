// Stand-in, written for this project, for the framework's System.Management (WMI), which Mono does
// not implement: only the members that ConnectionParamUtil calls. A query is answered by applying
// its "Caption LIKE '...'" conditions (% any text, _ one character, case ignored) to the device
// captions listed, one a line, in the file that the environment variable TELDALOR_DEVICE_LIST names.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementObjectSearcher : IDisposable
    {
        private readonly string queryString;

        public ManagementObjectSearcher(string scope, string queryString)
        {
            this.queryString = queryString;
        }

        public ManagementObjectCollection Get()
        {
            string listFile = Environment.GetEnvironmentVariable("TELDALOR_DEVICE_LIST");
            IEnumerable<string> captions = File.Exists(listFile) ? File.ReadAllLines(listFile) : new string[0];

            foreach (Match condition in Regex.Matches(queryString, @"Caption\s+LIKE\s+'([^']*)'", RegexOptions.IgnoreCase))
            {
                Regex like = new Regex("^" + Regex.Escape(condition.Groups[1].Value).Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase);
                captions = captions.Where(caption => like.IsMatch(caption.Trim())).ToList();
            }
            return new ManagementObjectCollection(captions.Select(caption => new ManagementObject(caption)).ToList());
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            this.objects = objects;
        }

        public int Count
        {
            get { return objects.Count; }
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }

        public void Dispose() { }
    }

    public class ManagementObject
    {
        private readonly string caption;

        internal ManagementObject(string caption)
        {
            this.caption = caption;
        }

        public object this[string propertyName]
        {
            get { return propertyName == "Caption" ? caption : null; }
        }
    }
}
