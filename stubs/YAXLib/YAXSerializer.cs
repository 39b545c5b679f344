// Stand-in for YAXLib's YAXSerializer: XML of public read/write properties, nested objects, lists and dictionaries.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;

namespace YAXLib
{
    public class YAXSerializer
    {
        private const string RealTypeAttr = "realtype";
        private const string NullAttr = "null";
        private const int MaxDepth = 32;

        private readonly Type m_Type;
        private readonly YAXExceptionHandlingPolicies m_Policy;
        private object m_BaseObject;

        public YAXSerializer(Type t) : this(t, YAXExceptionHandlingPolicies.ThrowErrorsOnly) { }

        public YAXSerializer(Type t, YAXExceptionHandlingPolicies exceptionPolicy)
            : this(t, exceptionPolicy, YAXExceptionTypes.Error) { }

        public YAXSerializer(Type t, YAXExceptionHandlingPolicies exceptionPolicy, YAXExceptionTypes defaultExType)
        {
            // This stub ignores defaultExType, unlike YAXLib, where it is the severity given to
            // errors that the policy then decides to throw or not.
            m_Type = t ?? throw new ArgumentNullException(nameof(t));
            m_Policy = exceptionPolicy;
        }

        /// <summary>Deserialize fills this object instead of creating a new one.</summary>
        public void SetDeserializationBaseObject(object obj) { m_BaseObject = obj; }

        public string Serialize(object obj)
        {
            var root = new XElement(ElementName(m_Type));
            if (obj != null)
                WriteValue(root, obj, obj.GetType(), new HashSet<object>(ReferenceEqualityComparer.Instance), 0);
            return root.ToString();
        }

        public object Deserialize(string input)
        {
            XElement root;
            try
            {
                root = XElement.Parse(input, LoadOptions.PreserveWhitespace);
            }
            catch (XmlException)
            {
                // YAXLib reports badly formed XML as its own YAXBadlyFormedXML exception, raised
                // according to the policy and the default exception type; this stub rethrows the
                // XmlException unless the policy is DoNotThrow.
                if (m_Policy == YAXExceptionHandlingPolicies.DoNotThrow) return null;
                throw;
            }
            var target = m_BaseObject;
            if (target == null)
            {
                var t = ResolveType(root) ?? m_Type;
                return ReadValue(root, t, null, 0);
            }
            return ReadValue(root, target.GetType(), target, 0);
        }

        // ---------- writing ----------

        private static string ElementName(Type t)
        {
            if (t.IsArray) return "ArrayOf" + ElementName(t.GetElementType());
            if (!t.IsGenericType) return XmlConvert.EncodeLocalName(t.Name);
            var name = t.Name.Substring(0, t.Name.IndexOf('`'));
            return XmlConvert.EncodeLocalName(name + "Of" + string.Concat(t.GetGenericArguments().Select(ElementName)));
        }

        private static bool IsSimple(Type t)
        {
            t = Nullable.GetUnderlyingType(t) ?? t;
            if (t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime)
                || t == typeof(DateTimeOffset) || t == typeof(TimeSpan) || t == typeof(Guid) || t == typeof(Uri))
                return true;
            if (t == typeof(object) || t.IsInterface || t.IsAbstract) return false;
            var conv = TypeDescriptor.GetConverter(t);
            return conv.GetType() != typeof(TypeConverter) && !(conv is ExpandableObjectConverter) && !(conv is CollectionConverter)
                   && conv.CanConvertFrom(typeof(string)) && conv.CanConvertTo(typeof(string));
        }

        private static string ToText(object value)
        {
            switch (value)
            {
                case string s: return s;
                case DateTime d: return d.ToString("o", CultureInfo.InvariantCulture);
                case DateTimeOffset d: return d.ToString("o", CultureInfo.InvariantCulture);
                case TimeSpan ts: return ts.ToString("c", CultureInfo.InvariantCulture);
                case double d: return d.ToString("R", CultureInfo.InvariantCulture);
                case float f: return f.ToString("R", CultureInfo.InvariantCulture);
                case IFormattable f when !(value is Enum): return f.ToString(null, CultureInfo.InvariantCulture);
                case Enum e: return e.ToString();
                case Uri u: return u.OriginalString;
            }
            var conv = TypeDescriptor.GetConverter(value.GetType());
            return conv.ConvertToInvariantString(value);
        }

        private static object FromText(string text, Type t)
        {
            var u = Nullable.GetUnderlyingType(t);
            if (u != null)
            {
                if (string.IsNullOrEmpty(text)) return null;
                t = u;
            }
            if (t == typeof(string) || t == typeof(object)) return text;
            if (t.IsEnum) return Enum.Parse(t, text, true);
            if (t == typeof(DateTime)) return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            if (t == typeof(DateTimeOffset)) return DateTimeOffset.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            if (t == typeof(TimeSpan)) return TimeSpan.Parse(text, CultureInfo.InvariantCulture);
            if (t == typeof(Guid)) return new Guid(text);
            if (t == typeof(Uri)) return new Uri(text, UriKind.RelativeOrAbsolute);
            if (t == typeof(bool)) return bool.Parse(text);
            if (t.IsPrimitive || t == typeof(decimal)) return Convert.ChangeType(text, t, CultureInfo.InvariantCulture);
            return TypeDescriptor.GetConverter(t).ConvertFromInvariantString(text);
        }

        private static string TypeName(Type t) => t.FullName + ", " + t.Assembly.GetName().Name;

        private static Type ResolveType(XElement e)
        {
            var a = e.Attribute(RealTypeAttr);
            if (a == null) return null;
            var t = Type.GetType(a.Value, false);
            if (t != null) return t;
            var comma = a.Value.LastIndexOf(", ", StringComparison.Ordinal);
            var full = comma > 0 ? a.Value.Substring(0, comma) : a.Value;
            foreach (var asm in AppDomain.CurrentDomain.GetAssemblies())
            {
                t = asm.GetType(full, false);
                if (t != null) return t;
            }
            return null;
        }

        private static Type DictionaryInterface(Type t) =>
            t.GetInterfaces().Concat(t.IsInterface ? new[] { t } : new Type[0])
             .FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IDictionary<,>));

        private static Type EnumerableItemType(Type t)
        {
            if (t.IsArray) return t.GetElementType();
            var i = t.GetInterfaces().Concat(t.IsInterface ? new[] { t } : new Type[0])
                     .FirstOrDefault(x => x.IsGenericType && x.GetGenericTypeDefinition() == typeof(IEnumerable<>));
            return i?.GetGenericArguments()[0] ?? typeof(object);
        }

        private static IEnumerable<MemberInfo> Members(Type t)
        {
            const BindingFlags all = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            foreach (var p in t.GetProperties(all))
            {
                if (p.GetIndexParameters().Length > 0 || p.IsDefined(typeof(YAXDontSerializeAttribute), true)) continue;
                var marked = p.IsDefined(typeof(YAXSerializableFieldAttribute), true);
                var getter = p.GetGetMethod(marked);
                // A marked read-only property is written, and read back into the object it returns.
                if (getter == null || (p.GetSetMethod(true) == null && !marked)) continue;
                if (!marked && !getter.IsPublic) continue;
                yield return p;
            }
            foreach (var f in t.GetFields(all))
            {
                if (f.IsDefined(typeof(YAXSerializableFieldAttribute), true) && !f.IsDefined(typeof(YAXDontSerializeAttribute), true)
                    && !f.IsInitOnly)
                    yield return f;
            }
        }

        private static Type MemberType(MemberInfo m) => m is PropertyInfo p ? p.PropertyType : ((FieldInfo)m).FieldType;
        private static object GetMember(MemberInfo m, object o) => m is PropertyInfo p ? p.GetValue(o, null) : ((FieldInfo)m).GetValue(o);

        private static void SetMember(MemberInfo m, object o, object v)
        {
            if (m is PropertyInfo p) p.GetSetMethod(true).Invoke(o, new[] { v });
            else ((FieldInfo)m).SetValue(o, v);
        }

        private static bool Skippable(Type t) =>
            typeof(Delegate).IsAssignableFrom(t) || t == typeof(IntPtr) || t == typeof(UIntPtr) || typeof(Type).IsAssignableFrom(t)
            || typeof(MemberInfo).IsAssignableFrom(t) || typeof(System.IO.Stream).IsAssignableFrom(t) || t.IsPointer;

        private void WriteValue(XElement el, object value, Type declared, HashSet<object> path, int depth)
        {
            var t = value.GetType();
            if (t != declared && !(Nullable.GetUnderlyingType(declared) == t))
                el.SetAttributeValue(RealTypeAttr, TypeName(t));
            if (IsSimple(t))
            {
                el.Value = ToText(value);
                return;
            }
            if (depth > MaxDepth || !path.Add(value)) return;
            try
            {
                var dictIf = DictionaryInterface(t);
                if (value is IDictionary dict)
                {
                    var kt = dictIf?.GetGenericArguments()[0] ?? typeof(object);
                    var vt = dictIf?.GetGenericArguments()[1] ?? typeof(object);
                    foreach (DictionaryEntry de in dict)
                    {
                        var kv = new XElement("KeyValuePair");
                        var k = new XElement("Key");
                        WriteValue(k, de.Key, kt, path, depth + 1);
                        kv.Add(k);
                        kv.Add(WriteChild("Value", de.Value, vt, path, depth + 1));
                        el.Add(kv);
                    }
                    return;
                }
                if (value is IEnumerable seq && !(value is string))
                {
                    var it = EnumerableItemType(t);
                    foreach (var item in seq)
                        el.Add(WriteChild(ElementName(item?.GetType() ?? it), item, it, path, depth + 1));
                    return;
                }
                foreach (var m in Members(t))
                {
                    var mt = MemberType(m);
                    if (Skippable(mt)) continue;
                    object v;
                    try { v = GetMember(m, value); }
                    catch (Exception) { continue; }
                    if (v == null || Skippable(v.GetType())) continue;
                    el.Add(WriteChild(m.Name, v, mt, path, depth + 1));
                }
            }
            finally
            {
                path.Remove(value);
            }
        }

        private XElement WriteChild(string name, object value, Type declared, HashSet<object> path, int depth)
        {
            var c = new XElement(name);
            if (value == null) c.SetAttributeValue(NullAttr, "true");
            else WriteValue(c, value, declared, path, depth);
            return c;
        }

        // ---------- reading ----------

        private static object NewInstance(Type t)
        {
            if (t.IsInterface || t.IsAbstract)
            {
                if (t.IsGenericType)
                {
                    var g = t.GetGenericTypeDefinition();
                    var args = t.GetGenericArguments();
                    if (g == typeof(IDictionary<,>) || g == typeof(IReadOnlyDictionary<,>)) return Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(args));
                    if (g == typeof(IList<>) || g == typeof(ICollection<>) || g == typeof(IEnumerable<>) || g == typeof(IReadOnlyList<>))
                        return Activator.CreateInstance(typeof(List<>).MakeGenericType(args));
                }
                if (t == typeof(IDictionary)) return new Hashtable();
                if (t == typeof(IList) || t == typeof(IEnumerable)) return new ArrayList();
                return null;
            }
            return Activator.CreateInstance(t, true);
        }

        private object ReadValue(XElement el, Type t, object existing, int depth)
        {
            if (el.Attribute(NullAttr)?.Value == "true") return null;
            t = ResolveType(el) ?? t;
            if (IsSimple(t) || (t == typeof(object) && !el.HasElements)) return FromText(el.Value, t);
            if (depth > MaxDepth) return existing;

            if (t.IsArray)
            {
                var et = t.GetElementType();
                var items = el.Elements().Select(c => ReadValue(c, et, null, depth + 1)).ToArray();
                var arr = Array.CreateInstance(et, items.Length);
                for (var i = 0; i < items.Length; i++) arr.SetValue(items[i], i);
                return arr;
            }

            var target = existing != null && t.IsInstanceOfType(existing) ? existing : NewInstance(t);
            if (target == null) return existing;
            var dictIf = DictionaryInterface(target.GetType());
            if (target is IDictionary dict)
            {
                var kt = dictIf?.GetGenericArguments()[0] ?? typeof(object);
                var vt = dictIf?.GetGenericArguments()[1] ?? typeof(object);
                dict.Clear();
                foreach (var kv in el.Elements("KeyValuePair"))
                {
                    var k = kv.Element("Key");
                    var v = kv.Element("Value");
                    if (k == null) continue;
                    dict[ReadValue(k, kt, null, depth + 1)] = v == null ? null : ReadValue(v, vt, null, depth + 1);
                }
                return target;
            }
            if (target is IEnumerable && !(target is string))
            {
                var it = EnumerableItemType(target.GetType());
                var add = target.GetType().GetMethod("Add", new[] { it });
                if (target is IList list && !list.IsFixedSize)
                {
                    list.Clear();
                    foreach (var c in el.Elements()) list.Add(ReadValue(c, it, null, depth + 1));
                }
                else if (add != null)
                {
                    target.GetType().GetMethod("Clear", Type.EmptyTypes)?.Invoke(target, null);
                    foreach (var c in el.Elements()) add.Invoke(target, new[] { ReadValue(c, it, null, depth + 1) });
                }
                return target;
            }
            foreach (var m in Members(target.GetType()))
            {
                var c = el.Element(m.Name);
                if (c == null) continue;
                try
                {
                    object current = null;
                    var mt = MemberType(m);
                    if (!IsSimple(mt))
                    {
                        try { current = GetMember(m, target); } catch (Exception) { current = null; }
                    }
                    if (m is PropertyInfo rp && rp.GetSetMethod(true) == null)
                    {
                        if (current != null && !IsSimple(current.GetType())) ReadValue(c, current.GetType(), current, depth + 1);
                        continue;
                    }
                    var v = ReadValue(c, mt, current, depth + 1);
                    if (v == null && mt.IsValueType && Nullable.GetUnderlyingType(mt) == null) continue;
                    SetMember(m, target, v);
                }
                catch (Exception) when (m_Policy != YAXExceptionHandlingPolicies.ThrowWarningsAndErrors)
                {
                    // A member that can't be set is a warning: the other members are still read.
                }
            }
            return target;
        }

        private sealed class ReferenceEqualityComparer : IEqualityComparer<object>
        {
            public static readonly ReferenceEqualityComparer Instance = new ReferenceEqualityComparer();
            public new bool Equals(object x, object y) => ReferenceEquals(x, y);
            public int GetHashCode(object obj) => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj);
        }
    }
}
