// Stand-in for YAXLib's attributes and enums (YAXSerializableField, YAXDontSerialize, exception policies).
using System;

namespace YAXLib
{
    /// <summary>Marks a field or property to be serialized even when it is not a public read/write property.</summary>
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
    public class YAXSerializableFieldAttribute : Attribute { }

    /// <summary>Excludes a field or property from serialization.</summary>
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property)]
    public class YAXDontSerializeAttribute : Attribute { }

    public enum YAXExceptionHandlingPolicies { ThrowWarningsAndErrors, ThrowErrorsOnly, DoNotThrow }

    public enum YAXExceptionTypes { Ignore, Warning, Error }
}

namespace YAXLib.Enums
{
    public enum YAXExceptionHandlingPolicies { ThrowWarningsAndErrors, ThrowErrorsOnly, DoNotThrow }

    public enum YAXExceptionTypes { Ignore, Warning, Error }
}
