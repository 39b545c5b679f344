/*
 * XML text helpers: indented printing, and the leaf values of a document as "key=value" pairs
 * (the key is the element's Name attribute when it has one, as in event data, else its name).
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace AlreLor.Utilities
{
    public static class XmlHelpers
    {
        public static string PrettyPrintXML(string xml)
        {
            var doc = XDocument.Parse(xml);
            var text = doc.ToString(SaveOptions.None);
            return doc.Declaration != null ? doc.Declaration + System.Environment.NewLine + text : text;
        }

        public static string XmlToKeyValuePairs(string xml, string valuesSeparator = "=", string pairSeparator = ";\r\n")
        {
            var doc = XDocument.Parse(xml);
            var pairs = new List<string>();
            foreach (var el in doc.Descendants().Where(e => !e.HasElements))
            {
                var nameAttr = el.Attributes().FirstOrDefault(a => a.Name.LocalName == "Name");
                if (nameAttr != null)
                {
                    pairs.Add(nameAttr.Value + valuesSeparator + el.Value);
                    continue;
                }
                if (!string.IsNullOrEmpty(el.Value) || !el.HasAttributes)
                    pairs.Add(el.Name.LocalName + valuesSeparator + el.Value);
                foreach (var a in el.Attributes().Where(a => !a.IsNamespaceDeclaration))
                    pairs.Add(el.Name.LocalName + "." + a.Name.LocalName + valuesSeparator + a.Value);
            }
            return string.Join(pairSeparator, pairs);
        }
    }
}
