// Stand-in for the EvtxECmd `evtx` library's event maps: one map file per event (EventId, Channel, Provider, Description, Maps of properties filled from XPath values).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;

namespace evtx
{
    internal class EventLogMap
    {
        internal static readonly List<EventLogMap> Maps = new List<EventLogMap>();

        int _eventId = -1;
        string _channel, _provider, _description;
        readonly List<PropertyMap> _properties = new List<PropertyMap>();

        class PropertyMap
        {
            public string Property, PropertyValue;
            public readonly List<KeyValuePair<string, string>> Values = new List<KeyValuePair<string, string>>();
        }

        /// <summary>Reads the YAML-like lines of a map: top-level keys, then "- Property:" items with
        /// PropertyValue (a text with %name% holes) and "- Name:"/"Value:" (an XPath) pairs.</summary>
        internal static EventLogMap Read(string[] lines)
        {
            // Map lines are read one by one here, keeping only flat key: value pairs and the few
            // keys named below, whereas the library loads its map files through a YAML parser.
            var map = new EventLogMap();
            PropertyMap current = null;
            string valueName = null;
            foreach (var raw in lines)
            {
                var line = raw.TrimEnd();
                var trimmed = line.TrimStart().TrimStart('-').TrimStart();
                int colon = trimmed.IndexOf(':');
                if (trimmed.StartsWith("#") || colon < 0) continue;
                string key = trimmed.Substring(0, colon).Trim(), value = Unquote(trimmed.Substring(colon + 1).Trim());
                bool top = !char.IsWhiteSpace(line[0]) && line[0] != '-';
                if (top)
                {
                    switch (key)
                    {
                        case "EventId": int.TryParse(value, out map._eventId); break;
                        case "Channel": map._channel = value; break;
                        case "Provider": map._provider = value; break;
                        case "Description": map._description = value; break;
                    }
                    current = null;
                    continue;
                }
                switch (key)
                {
                    case "Property": current = new PropertyMap { Property = value }; map._properties.Add(current); break;
                    case "PropertyValue": if (current != null) current.PropertyValue = value; break;
                    case "Name": valueName = value; break;
                    case "Value": if (current != null && valueName != null) current.Values.Add(new KeyValuePair<string, string>(valueName, value)); break;
                }
            }
            return map;
        }

        static string Unquote(string s)
        {
            if (s.Length >= 2 && s[0] == '"' && s[s.Length - 1] == '"')
                return s.Substring(1, s.Length - 2).Replace("\\\"", "\"").Replace("\\\\", "\\");
            if (s.Length >= 2 && s[0] == '\'' && s[s.Length - 1] == '\'')
                return s.Substring(1, s.Length - 2).Replace("''", "'");
            return s;
        }

        /// <summary>Fills MapDescription and the mapped properties from the first map that matches the event.</summary>
        internal static void Apply(EventRecord record, XDocument doc)
        {
            var map = Maps.FirstOrDefault(m => m._eventId == record.EventId
                && string.Equals(m._channel, record.Channel, StringComparison.OrdinalIgnoreCase)
                && (string.IsNullOrEmpty(m._provider) || string.Equals(m._provider, record.Provider, StringComparison.OrdinalIgnoreCase)));
            if (map == null) return;
            record.MapDescription = map._description;
            foreach (var p in map._properties)
            {
                string text = p.PropertyValue ?? "";
                foreach (var v in p.Values)
                    text = text.Replace("%" + v.Key + "%", Evaluate(doc, v.Value));
                record.SetProperty(p.Property, text);
            }
        }

        static string Evaluate(XDocument doc, string xpath)
        {
            object result;
            try { result = doc.XPathEvaluate(xpath); }
            catch (XPathException) { return ""; }
            if (result is IEnumerable items)
            {
                foreach (var o in items)
                    return o is XElement e ? e.Value : o is XAttribute a ? a.Value : o.ToString();
                return "";
            }
            return Convert.ToString(result, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
