using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace TORBELIO.FSMonitoring.Service.Common
{
    /// <summary>
    /// The settings of the service, its log reader and its log writer. Each setter stores the value
    /// at once in FSMonitoring.settings.xml beside the program.
    /// </summary>
    public class Settings
    {
        private static readonly Settings _instance = new Settings();
        private readonly string _file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FSMonitoring.settings.xml");
        private readonly Dictionary<string, string> _values = new Dictionary<string, string>();

        private Settings()
        {
            if (File.Exists(_file))
            {
                foreach (XElement element in XElement.Load(_file).Elements())
                {
                    _values[element.Name.LocalName] = element.Value;
                }
            }
        }

        public static Settings Instance
        {
            get { return _instance; }
        }

        public bool Started { get { return Get("Started", false); } set { Set("Started", value); } }
        public string IncludeFilter { get { return Get("IncludeFilter", string.Empty); } set { Set("IncludeFilter", value); } }
        public string ExcludeFilter { get { return Get("ExcludeFilter", string.Empty); } set { Set("ExcludeFilter", value); } }
        public LogType LogType { get { return Get("LogType", LogType.Read | LogType.Write | LogType.Delete); } set { Set("LogType", value); } }
        public long CurrentDriveMask { get { return Get("CurrentDriveMask", 0L); } set { Set("CurrentDriveMask", value); } }
        public bool IncludeSID { get { return Get("IncludeSID", false); } set { Set("IncludeSID", value); } }
        public int FilesDeleteLimit { get { return Get("FilesDeleteLimit", 7); } set { Set("FilesDeleteLimit", value); } }
        public int FilesDeleteLimitEnum { get { return Get("FilesDeleteLimitEnum", (int)FileDeleteEnum.Day); } set { Set("FilesDeleteLimitEnum", value); } }
        public int FileCreatePeriod { get { return Get("FileCreatePeriod", 1); } set { Set("FileCreatePeriod", value); } }
        public bool DeleteLogFiles { get { return Get("DeleteLogFiles", true); } set { Set("DeleteLogFiles", value); } }
        public bool DeleteBySize { get { return Get("DeleteBySize", false); } set { Set("DeleteBySize", value); } }
        public int SizeLimit { get { return Get("SizeLimit", 100); } set { Set("SizeLimit", value); } }
        public string FileDirectory { get { return Get("FileDirectory", "Trace"); } set { Set("FileDirectory", value); } }
        public string EventLogSource { get { return Get("EventLogSource", "FSMonitoring"); } set { Set("EventLogSource", value); } }
        public TraceLevel ConsoleTraceLevel { get { return Get("ConsoleTraceLevel", TraceLevel.Info); } set { Set("ConsoleTraceLevel", value); } }
        public TraceLevel EventLogTraceLevel { get { return Get("EventLogTraceLevel", TraceLevel.Error); } set { Set("EventLogTraceLevel", value); } }
        public TraceLevel FileTraceLevel { get { return Get("FileTraceLevel", TraceLevel.Info); } set { Set("FileTraceLevel", value); } }

        private T Get<T>(string name, T defaultValue)
        {
            lock (_values)
            {
                string value;
                return _values.TryGetValue(name, out value)
                    ? (T)TypeDescriptor.GetConverter(typeof(T)).ConvertFromInvariantString(value)
                    : defaultValue;
            }
        }

        private void Set<T>(string name, T value)
        {
            lock (_values)
            {
                _values[name] = TypeDescriptor.GetConverter(typeof(T)).ConvertToInvariantString(value);
                new XElement("Settings", _values.Select(pair => new XElement(pair.Key, pair.Value))).Save(_file);
            }
        }
    }
}
