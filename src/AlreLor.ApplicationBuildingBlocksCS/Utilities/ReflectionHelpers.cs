/*
 * Reads a static (Shared) property or field named "Namespace.Type.Member" from any loaded assembly.
 */
using System;
using System.Linq;
using System.Reflection;

namespace AlreLor.Utilities
{
    public static class ReflectionHelpers
    {
        public static object GetSharedPropertyValue(string fullName)
        {
            // The last dot splits the type from the member: "System.Environment.NewLine" gives the
            // type System.Environment and the member NewLine. A result of dot <= 0 rejects null,
            // empty and a name with no type part.
            var dot = fullName?.Trim().LastIndexOf('.') ?? -1;
            if (dot <= 0)
                throw new ArgumentException("Expected Namespace.Type.Property, got: " + fullName);
            var typeName = fullName.Trim().Substring(0, dot);
            var memberName = fullName.Trim().Substring(dot + 1);
            // Type.GetType without an assembly name looks only in the calling assembly and
            // mscorlib, so every loaded assembly is tried next and the first that has the type
            // wins. Both lookups ignore case.
            var type = Type.GetType(typeName, false, true) ??
                       AppDomain.CurrentDomain.GetAssemblies()
                           .Select(a => a.GetType(typeName, false, true))
                           .FirstOrDefault(t => t != null);
            if (type == null)
                throw new TypeLoadException("Type not found: " + typeName);
            const BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.IgnoreCase | BindingFlags.FlattenHierarchy;
            var prop = type.GetProperty(memberName, flags);
            // A property is tried before a field of the same name.
            if (prop != null) return prop.GetValue(null, null);
            var field = type.GetField(memberName, flags);
            if (field != null) return field.GetValue(null);
            throw new MissingMemberException(typeName, memberName);
        }
    }
}
