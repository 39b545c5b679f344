// Stand-in for the EvtxECmd `evtx` library's EventRecord: the fields come from the event XML that libevtx1 returns.
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace evtx
{
    public class EventRecord
    {
        internal EventRecord(long recordNumber, ulong writtenTime, int? eventId, int? level, string sourceName,
            string computerName, string userSid, string xml, string sourceFile, bool hidden)
        {
            RecordNumber = recordNumber;
            SourceFile = sourceFile;
            HiddenRecord = hidden;
            Xml = xml;
            var doc = XDocument.Parse(xml ?? "<Event/>");
            foreach (var e in doc.Descendants())
            {
                e.Name = e.Name.LocalName;
                e.Attributes().Where(a => a.IsNamespaceDeclaration).Remove();
            }
            var sys = doc.Root.Element("System");

            EventRecordId = sys?.Element("EventRecordID")?.Value ?? recordNumber.ToString();
            EventId = eventId ?? ToInt(sys?.Element("EventID")?.Value);
            int lvl = level ?? ToInt(sys?.Element("Level")?.Value);
            Level = lvl == 0 ? "LogAlways" : lvl == 1 ? "Critical" : lvl == 2 ? "Error" : lvl == 3 ? "Warning" : lvl == 4 ? "Information" : lvl == 5 ? "Verbose" : lvl.ToString();
            Provider = (string)sys?.Element("Provider")?.Attribute("Name") ?? sourceName;
            Channel = sys?.Element("Channel")?.Value;
            Computer = sys?.Element("Computer")?.Value ?? computerName;
            ProcessId = ToInt((string)sys?.Element("Execution")?.Attribute("ProcessID"));
            ThreadId = ToInt((string)sys?.Element("Execution")?.Attribute("ThreadID"));
            UserId = (string)sys?.Element("Security")?.Attribute("UserID") ?? userSid;
            Keywords = sys?.Element("Keywords")?.Value;
            string time = (string)sys?.Element("TimeCreated")?.Attribute("SystemTime");
            TimeCreated = time != null && DateTimeOffset.TryParse(time, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out var t)
                ? t : new DateTimeOffset(DateTime.FromFileTimeUtc((long)writtenTime));

            var payload = doc.Root.Element("EventData") ?? doc.Root.Element("UserData");
            // Payload keeps the EventData or UserData element as raw XML text, while the library
            // gives Payload as JSON converted from that element.
            Payload = payload?.ToString(SaveOptions.DisableFormatting);
            if (payload != null)
            {
                // Without a map, PayloadData1.. hold the first data items as "Name: value".
                var items = payload.Name == "UserData" ? payload.Elements().SelectMany(x => x.Elements()) : payload.Elements();
                int i = 0;
                foreach (var x in items.Take(6))
                {
                    string name = (string)x.Attribute("Name") ?? (x.Name == "Data" ? null : x.Name.LocalName);
                    SetProperty("PayloadData" + ++i, name == null ? x.Value : name + ": " + x.Value);
                }
            }
            EventLogMap.Apply(this, doc);
        }

        internal void SetProperty(string name, string value)
        {
            switch (name)
            {
                case "PayloadData1": PayloadData1 = value; break;
                case "PayloadData2": PayloadData2 = value; break;
                case "PayloadData3": PayloadData3 = value; break;
                case "PayloadData4": PayloadData4 = value; break;
                case "PayloadData5": PayloadData5 = value; break;
                case "PayloadData6": PayloadData6 = value; break;
                case "UserName": UserName = value; break;
                case "RemoteHost": RemoteHost = value; break;
                case "ExecutableInfo": ExecutableInfo = value; break;
            }
        }

        private static int ToInt(string s) => int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i) ? i : 0;

        public long RecordNumber { get; }
        public string EventRecordId { get; }
        public DateTimeOffset TimeCreated { get; }
        public int EventId { get; }
        public string Level { get; }
        public string Provider { get; }
        public string Channel { get; }
        public int ProcessId { get; }
        public int ThreadId { get; }
        public string Computer { get; }
        public string UserId { get; }
        public string MapDescription { get; internal set; }
        public string UserName { get; private set; }
        public string RemoteHost { get; private set; }
        public string PayloadData1 { get; private set; }
        public string PayloadData2 { get; private set; }
        public string PayloadData3 { get; private set; }
        public string PayloadData4 { get; private set; }
        public string PayloadData5 { get; private set; }
        public string PayloadData6 { get; private set; }
        public string ExecutableInfo { get; private set; }
        public bool HiddenRecord { get; }
        public string SourceFile { get; }
        public string Keywords { get; }
        public string Payload { get; }
        /// <summary>The whole event XML as libevtx renders it.</summary>
        public string Xml { get; }
    }
}
