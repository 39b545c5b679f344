/*
 * Turns an object's public instance properties into delimited key/value text or into a dictionary,
 * using reflection. When asked, it skips null, blank, default and non-finite values. The three
 * Dump helpers fix the separators and escaping and then call ToSerializedString. Nested
 * class-typed properties recurse with a dotted key prefix. Property lists and per-type default
 * values are cached in static dictionaries that both serializers share, and every DateTime is
 * written through DateTimeToReadableString in invariant culture.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;

namespace AlreLor.Utilities
{
	public static class GenericObjectSerializer
	{
		/// <summary>
		/// Filled on the first use of each type and never emptied; the Lazy wrapper only defers
		/// creating the dictionary.
		/// </summary>
		static Lazy<Dictionary<Type, PropertyInfo[]>> m_Cache = new Lazy<Dictionary<Type, PropertyInfo[]>>();
		/// <summary>
		/// Holds one boxed default per value type, such as 0 for int, which is compared against
		/// property values to drop defaults.
		/// </summary>
		static Lazy<Dictionary<Type, object>> m_DefaultValues = new Lazy<Dictionary<Type, object>>();

		/// <summary>
		/// Objects whose nested class-typed properties are currently being serialized on this thread.
		/// </summary>
		[ThreadStatic]
		static List<object> m_Path;

		private static bool IsOnPath(object owner, object val)
		{
			if (m_Path == null)
				m_Path = new List<object>();
			return ReferenceEquals(owner, val) || m_Path.Any(p => ReferenceEquals(p, val));
		}

		/// <summary>
		/// Picks a short format that still keeps the value. A 1 January date in year 1, 1900 or
		/// 1970 is treated as a bare time, so 1900-01-01 13:05:00 gives 13:05:00.
		/// </summary>
		public static string GetBestParsableAndReadableDateTimeFormatStrnig(DateTime dt)
		{
			string result = "O"; // 2008-06-15T21:15:07.0000000

			if (dt.Day == 1 && dt.Month == 1)
			{
				if (dt.Year == 1900 || dt.Year == 1970 || dt.Year == 1)
				{
					if (dt.Millisecond == 0)
						result = "HH:mm:ss";
					else
						result = "HH:mm:ss.fff";
					return result;
				}
			}

			// Midnight gives a date only, such as 2008-06-15. A nonzero millisecond gives a fixed
			// three-digit fraction. Any other time keeps the round-trip O format, which also
			// carries Kind information.
			if (dt.TimeOfDay.Ticks == 0)
				result = "yyyy-MM-dd";
			else if (dt.Millisecond != 0)
				result = "yyyy-MM-ddTHH:mm:ss.fff";

			return result;
		}

		public static bool IsNumericType(Type t)
		{
			// Unwraps Nullable<T> so that int? counts the same as int; char, bool and
			// non-primitive types fall through to default and return false.
			var tc = Type.GetTypeCode(t.IsGenericType && t.GetGenericTypeDefinition() == typeof(Nullable<>) ? Nullable.GetUnderlyingType(t) : t);

			switch (tc)
			{
			case TypeCode.Byte:
			case TypeCode.Decimal:
			case TypeCode.Double:
			case TypeCode.Int16:
			case TypeCode.Int32:
			case TypeCode.Int64:
			case TypeCode.SByte:
			case TypeCode.Single:
			case TypeCode.UInt16:
			case TypeCode.UInt32:
			case TypeCode.UInt64:
				return true;
			default:
				return false;
			}
		}

		public static bool IsIntegerType(Type t)
		{
			var tc = Type.GetTypeCode(t.IsGenericType && t.GetGenericTypeDefinition() == typeof(Nullable<>) ? Nullable.GetUnderlyingType(t) : t);

			switch (tc)
			{
			case TypeCode.Byte:
			case TypeCode.Int16:
			case TypeCode.Int32:
			case TypeCode.Int64:
			case TypeCode.SByte:
			case TypeCode.UInt16:
			case TypeCode.UInt32:
			case TypeCode.UInt64:
				return true;
			default:
				return false;
			}
		}

		public static bool IsDateTime(Type t)
		{
			var tc = Type.GetTypeCode(t.IsGenericType && t.GetGenericTypeDefinition() == typeof(Nullable<>) ? Nullable.GetUnderlyingType(t) : t);
			if (tc == TypeCode.DateTime)
				return true;
			return false;
		}

		public static bool IsBooleanType(Type t)
		{
            var tc = Type.GetTypeCode(t.IsGenericType && t.GetGenericTypeDefinition() == typeof(Nullable<>) ? Nullable.GetUnderlyingType(t) : t);
			if (tc == TypeCode.Boolean)
				return true;
			return false;
		}
	
		public static string DateTimeToReadableString(DateTime dt)
		{
			return dt.ToString(GetBestParsableAndReadableDateTimeFormatStrnig(dt), CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Semicolons inside string values become underscores so they cannot be mistaken for the
		/// separator; array elements and other non-string values are not passed through this
		/// function.
		/// </summary>
		public static string DumpObjectToParsableString(object obj, string prefix = "")
		{
			return ToSerializedString(obj, "; ", "=", "", s => s.Replace(";", "_"), prefix, true).ToString();
		}

		public static string DumpObjectToReadableStringWithNewLines(object obj, string prefix = "")
		{
			return ToSerializedString(obj, ";\r\n", "=", "", s => s.Replace(";", "_"), prefix, true).ToString();
		}

		/// <summary>
		/// HttpUtility.UrlEncode writes spaces as plus signs and encodes a literal plus, so
		/// replacing each plus with a space puts the original spaces back in the output.
		/// </summary>
		public static string DumpObjectAsUriString(object obj, string prefix = "")
		{
			return ToSerializedString(obj, "&", "=", "", s => HttpUtility.UrlEncode(s).Replace("+", " "), prefix, true).ToString();
		}

		// Will ignore values that are null, or defaults 
		public static StringBuilder ToSerializedString(object obj, string separator, string valueAssigner, string keyMark, Func<string, string> valueEscapeFunc, string recursivePrefix, bool bIgnoreDefaults)
		{
			// Returns an empty builder when nothing qualifies, and the nested-class branch relies
			// on that to skip empty children.
			StringBuilder sb = new StringBuilder();
			PropertyInfo[] rprops;
			Type objType = obj.GetType();
			if (!m_Cache.Value.TryGetValue(objType, out rprops))
			{
				rprops = objType.GetProperties(BindingFlags.Public | BindingFlags.Instance);
				m_Cache.Value.Add(objType, rprops);
			}

			// Stays empty until the first pair is written, so the output never starts with a
			// separator; it is only switched once the builder is non-empty.
			string thisSeparator = "";

			foreach (var prop in rprops)
			{
				// Skips any property named Item, the default name of an indexer, because GetValue
				// cannot read an indexer without arguments.
				if (prop.Name == "Item")
					continue;

				object val = null;
				// A getter that throws simply drops that property.
				try
				{
					val = prop.GetValue(obj);
				}
				catch
				{
					continue;
				}

				if (val != null)
				{
					object myDef = null;
					if (prop.PropertyType.IsValueType || prop.PropertyType == typeof(DateTime))
					{
						if (!m_DefaultValues.Value.TryGetValue(prop.PropertyType, out myDef))
						{
							myDef = Activator.CreateInstance(prop.PropertyType);
							m_DefaultValues.Value.Add(prop.PropertyType, myDef);
						}
					}

					// DateTime arrays use zero-based indices, such as Dates[0]=2008-06-15, while
					// other arrays start at 1, such as Tags[1]=a. Array elements are written even
					// when defaults are ignored.
					if (prop.PropertyType.IsArray && val.GetType() == typeof(DateTime[]))
					{
						int i = 0;
						foreach (DateTime dt in val as DateTime[])
						{
							sb.Append(string.Format("{0}{1}{2}{3}[{4}]{5}{6}", thisSeparator, keyMark, recursivePrefix, prop.Name, i, valueAssigner, DateTimeToReadableString(dt)));
							i++;
							thisSeparator = separator;
						}
					}
					else if (prop.PropertyType.IsArray)
					{
						int i = 1;
						foreach (var vs in val as Array)
						{
							sb.Append(string.Format("{0}{1}{2}{3}[{4}]{5}{6}", thisSeparator, keyMark, recursivePrefix, prop.Name, i, valueAssigner, vs));
							i++;
							thisSeparator = separator;
						}
					}
					else if (prop.PropertyType == typeof(string))
					{
						// With bIgnoreDefaults, empty or whitespace-only strings are left out.
						if (!bIgnoreDefaults || !string.IsNullOrWhiteSpace(val.ToString()))
						{
							sb.Append(thisSeparator + keyMark + recursivePrefix + prop.Name + valueAssigner + valueEscapeFunc(val.ToString()));
						}
					}
					else if (prop.PropertyType == typeof(DateTime))
					{
						if (!bIgnoreDefaults || !val.Equals(myDef))
						{
							sb.Append(thisSeparator + keyMark + recursivePrefix + prop.Name + valueAssigner + DateTimeToReadableString((DateTime)val));
						}
					}
					else if (prop.PropertyType == typeof(Double))
					{
						// When defaults are ignored, 0, NaN and both infinities are dropped; kept
						// values use invariant culture, so the decimal point is always a period.
						if (!bIgnoreDefaults || (!val.Equals(myDef) && !val.Equals(Double.NaN) && !val.Equals(Double.NegativeInfinity) && !val.Equals(Double.PositiveInfinity)))
						{
							sb.Append(thisSeparator + keyMark + recursivePrefix + prop.Name + valueAssigner + ((double)val).ToString(CultureInfo.InvariantCulture));
						}
					}
					else if (prop.PropertyType.IsValueType)
					{
						if (!bIgnoreDefaults || !val.Equals(myDef))
						{
							// Other structs, enums and bools are formatted through string.Format
							// in the current culture, except nullable dates, which go through
							// DateTimeToReadableString; an enum prints its name, and false is
							// dropped as a default.
							sb.Append(string.Format("{0}{1}{2}{3}{4}{5}", thisSeparator, keyMark, recursivePrefix, prop.Name, valueAssigner, val is DateTime ? (object)DateTimeToReadableString((DateTime)val) : val));
						}
					}
					else if (prop.PropertyType.IsClass && !IsOnPath(obj, val))
					{
						// Recurses with the property name appended to the prefix, as in
						// Address.City=Paris, so nested keys stay distinct; the child is
						// serialized a second time in order to append it. A value that is
						// already being serialized higher up is skipped.
						m_Path.Add(obj);
						try
						{
							if (ToSerializedString(val, separator, valueAssigner, keyMark, valueEscapeFunc, recursivePrefix + prop.Name + ".", bIgnoreDefaults).Length > 0)
							{
								sb.Append(thisSeparator);
								sb.Append(ToSerializedString(val, separator, valueAssigner, keyMark, valueEscapeFunc, recursivePrefix + prop.Name + ".", bIgnoreDefaults));
							}
						}
						finally
						{
							m_Path.RemoveAt(m_Path.Count - 1);
						}
					}

					if (sb.Length > 0)
						thisSeparator = separator;
				}
			}

			return sb;
		}

		// Will ignore values that are null, or defaults 
		public static Dictionary<string, string> ToSerializedDictionary(object obj, Func<string, string> valueEscapeFunc, string recursivePrefix, bool bIgnoreDefaults)
		{
			// Mirrors ToSerializedString, but builds keys from the prefix and the name, with no
			// separators or key marks.
			Dictionary<string, string> dict = new Dictionary<string, string>();
			PropertyInfo[] rprops;
			Type objType = obj.GetType();
			if (!m_Cache.Value.TryGetValue(objType, out rprops))
			{
				rprops = objType.GetProperties(BindingFlags.Public | BindingFlags.Instance);
				m_Cache.Value.Add(objType, rprops);
			}

			foreach (var prop in rprops)
			{
				if (prop.Name == "Item")
					continue;

				object val = null;
				try
				{
					val = prop.GetValue(obj);
				}
				catch
				{
					continue;
				}

				if (val != null)
				{
					object myDef = null;
					if (prop.PropertyType.IsValueType || prop.PropertyType == typeof(DateTime))
					{
						if (!m_DefaultValues.Value.TryGetValue(prop.PropertyType, out myDef))
						{
							myDef = Activator.CreateInstance(prop.PropertyType);
							m_DefaultValues.Value.Add(prop.PropertyType, myDef);
						}
					}

					if (prop.PropertyType.IsArray && val.GetType() == typeof(DateTime[]))
					{
						int i = 0;
						foreach (DateTime dt in val as DateTime[])
						{
							// Dictionary.Add throws on a repeated key, so each key here must be
							// unique within one call.
							dict.Add(string.Format("{0}{1}[{2}]", recursivePrefix, prop.Name, i), DateTimeToReadableString(dt) ?? "");
							i++;
						}
					}
					else if (prop.PropertyType.IsArray)
					{
						int i = 1;
						foreach (var vs in val as Array)
						{
							dict.Add(string.Format("{0}{1}[{2}]", recursivePrefix, prop.Name, i), string.Format("{0}", vs));
							i++;
						}
					}
					else if (prop.PropertyType == typeof(string))
					{
						if (!bIgnoreDefaults || !string.IsNullOrWhiteSpace(val.ToString()))
						{
							dict.Add(recursivePrefix + prop.Name, valueEscapeFunc(val.ToString()) ?? "");
						}
					}
					else if (prop.PropertyType == typeof(DateTime))
					{
						if (!bIgnoreDefaults || !val.Equals(myDef))
						{
							dict.Add(recursivePrefix + prop.Name, DateTimeToReadableString((DateTime)val) ?? "");
						}
					}
					else if (prop.PropertyType == typeof(Double))
					{
						if (!bIgnoreDefaults || (!val.Equals(myDef) && !val.Equals(Double.NaN) && !val.Equals(Double.NegativeInfinity) && !val.Equals(Double.PositiveInfinity)))
						{
							dict.Add(recursivePrefix + prop.Name, ((double)val).ToString(CultureInfo.InvariantCulture));
						}
					}
					else if (prop.PropertyType.IsValueType)
					{
						if (!bIgnoreDefaults || !val.Equals(myDef))
						{
							dict.Add(recursivePrefix + prop.Name, val is DateTime ? DateTimeToReadableString((DateTime)val) : string.Format("{0}", val));
						}
					}
					else if (prop.PropertyType.IsClass && !IsOnPath(obj, val))
					{
						// Child entries are merged through the indexer, so a key that is already
						// present is overwritten rather than raising an error. A value that is
						// already being serialized higher up is skipped.
						m_Path.Add(obj);
						try
						{
							var tmp = ToSerializedDictionary(val, valueEscapeFunc, recursivePrefix + prop.Name + ".", bIgnoreDefaults);
							if (tmp.Count > 0)
							{
								foreach (var kvp in tmp)
								{
									dict[kvp.Key] = kvp.Value;
								}
							}
						}
						finally
						{
							m_Path.RemoveAt(m_Path.Count - 1);
						}
					}
				}
			}

			return dict;
		}
	}
}
