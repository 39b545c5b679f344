/*
 * A readable caption for an enum member; GetEnumDescription falls back to the member's name.
 */
using System;

namespace AlreLor.Utilities
{
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Enum | AttributeTargets.Property, AllowMultiple = false)]
    public class EnumDescriptionAttribute : Attribute
    {
        public EnumDescriptionAttribute(string description)
        {
            Description = description;
        }

        public string Description { get; private set; }

        public static string GetEnumDescription(Enum value)
        {
            if (value == null) return "";
            var name = value.ToString();
            // GetField finds nothing when ToString yields no single member name. For example, an
            // undefined value such as 99 gives "99", which is returned as is.
            var field = value.GetType().GetField(name);
            if (field == null) return name;
            var attribs = (EnumDescriptionAttribute[])field.GetCustomAttributes(typeof(EnumDescriptionAttribute), false);
            // Inherited lookup is off and the attribute allows one instance, so only the first is
            // read.
            return attribs.Length > 0 ? attribs[0].Description : name;
        }
    }
}
