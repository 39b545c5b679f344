// Stand-in for DevExpress.Xpo: a session with a class dictionary mapping a class and its members to a table and columns.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.Xpo
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field)]
    public class PersistentAttribute : Attribute
    {
        public PersistentAttribute() { }
        public PersistentAttribute(string mapTo) { MapTo = mapTo; }
        /// <summary>The table (for a class) or column (for a member) name.</summary>
        public string MapTo { get; }
    }

    public class Session : IDisposable
    {
        /// <summary>
        /// The connection string is only stored, and nothing in this stub opens a database with it.
        /// An XPO Session uses it to build its data layer when it connects.
        /// </summary>
        public string ConnectionString { get; set; }
        public Metadata.XPDictionary Dictionary { get; } = new Metadata.XPDictionary();
        /// <summary>
        /// Dispose does nothing in this stub, whereas disposing an XPO Session releases the session
        /// and the objects it holds.
        /// </summary>
        public void Dispose() { }
    }
}

namespace DevExpress.Xpo.Metadata
{
    public class XPDictionary
    {
        public List<XPClassInfo> Classes { get; } = new List<XPClassInfo>();
        public XPClassInfo GetClassInfo(string className) => Classes.FirstOrDefault(c => c.ClassName == className);
    }

    public class XPMemberInfo
    {
        internal XPMemberInfo(XPClassInfo owner, string name, Type type, Attribute[] attributes)
        {
            Owner = owner; Name = name; MemberType = type;
            MappingField = attributes.OfType<PersistentAttribute>().Select(a => a.MapTo).FirstOrDefault(m => !string.IsNullOrEmpty(m)) ?? name;
        }
        public XPClassInfo Owner { get; }
        public string Name { get; }
        public Type MemberType { get; }
        /// <summary>The column the member is stored in.</summary>
        public string MappingField { get; }
    }

    public abstract class XPClassInfo
    {
        protected XPClassInfo(XPDictionary dictionary, string className, Attribute[] attributes)
        {
            Dictionary = dictionary; ClassName = className;
            TableName = attributes.OfType<PersistentAttribute>().Select(a => a.MapTo).FirstOrDefault(m => !string.IsNullOrEmpty(m)) ?? className;
            dictionary?.Classes.Add(this);
        }
        public XPDictionary Dictionary { get; }
        public string ClassName { get; }
        /// <summary>The table the class is stored in.</summary>
        public string TableName { get; }
        public IList<XPMemberInfo> Members { get; } = new List<XPMemberInfo>();
        public XPMemberInfo FindMember(string name) => Members.FirstOrDefault(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase));
        public XPMemberInfo CreateMember(string propertyName, Type propertyType, params Attribute[] attributes)
        {
            var m = new XPMemberInfo(this, propertyName, propertyType, attributes ?? new Attribute[0]);
            Members.Add(m);
            return m;
        }
    }

    /// <summary>A class defined at run time, with no .NET type behind it.</summary>
    public class XPDataObjectClassInfo : XPClassInfo
    {
        public XPDataObjectClassInfo(XPDictionary dictionary, string className, params Attribute[] attributes)
            : base(dictionary, className, attributes ?? new Attribute[0]) { }
    }
}
