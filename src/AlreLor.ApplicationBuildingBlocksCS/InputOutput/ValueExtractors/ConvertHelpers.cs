/*
 * Culture-aware converters for the field types the extractors use. They take empty text
 * themselves (CustomNullHandling) and give null, so empty columns of typed fields read as null.
 */
using System;
using System.Globalization;

namespace AlreLor.InputOutput.ValueExtractors
{
    /// <summary>
    /// GetDefaultConverter picks a converter per type. All the converters share
    /// CultureConverterBase, which handles blank text and errors, while each subclass supplies only
    /// Parse.
    /// </summary>
    public static class ConvertHelpers
    {
        /// <summary>
        /// The converter for a field type (nullable types use the converter of their underlying
        /// type); string and unknown types give null, so FieldBase uses Convert.ChangeType.
        /// </summary>
        public static ConverterBase GetDefaultConverter(string fieldName, Type fieldType, CultureInfo culture = null)
        {
            // A null type gives no converter.
            if (fieldType == null) return null;
            culture = culture ?? CultureInfo.CurrentCulture;
            // Matching uses the underlying type, so int? gets an Int32Converter.
            var t = Nullable.GetUnderlyingType(fieldType) ?? fieldType;
            ConverterBase conv = null;
            // Only exact matches count, so Int16, Decimal and string get null. DateTime always
            // gets the plain DateTimeConverter; the DateOnly and TimeOnly variants are used only
            // when created explicitly.
            if (t == typeof(DateTime)) conv = new DateTimeConverter(culture);
            else if (t == typeof(TimeSpan)) conv = new TimeSpanConverter(culture);
            else if (t == typeof(Int64)) conv = new Int64Converter(culture);
            else if (t == typeof(Int32)) conv = new Int32Converter(culture);
            else if (t == typeof(Double)) conv = new DoubleConverter(culture);
            else if (t == typeof(Boolean)) conv = new BooleanConverter();
            // The destination type is the declared type, which may be nullable (for example int?),
            // not the underlying t.
            if (conv != null) conv.mDestinationType = fieldType;
            return conv;
        }

        public abstract class CultureConverterBase : ConverterBase
        {
            protected CultureInfo Culture;

            protected CultureConverterBase(CultureInfo culture)
            {
                Culture = culture ?? CultureInfo.CurrentCulture;
            }

            protected internal override bool CustomNullHandling => true;

            public override object StringToField(string from)
            {
                // Whitespace-only text also gives null, not just empty text; "   " gives null.
                if (string.IsNullOrWhiteSpace(from)) return null;
                try
                {
                    // The text is trimmed before parsing, so " 42 " parses as 42.
                    return Parse(from.Trim());
                }
                catch (Exception ex)
                {
                    // Any parse failure, such as FormatException or OverflowException, is passed
                    // on through ThrowConvertException with the original message.
                    ThrowConvertException(from, ex.Message);
                    return null;
                }
            }

            protected abstract object Parse(string from);
        }

        public class DateTimeConverter : CultureConverterBase
        {
            public DateTimeConverter(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// The culture decides the order of day and month and the separators; AllowWhiteSpaces
            /// tolerates spaces between the parts.
            /// </summary>
            protected override object Parse(string from) => DateTime.Parse(from, Culture, DateTimeStyles.AllowWhiteSpaces);
        }

        /// <summary>Keeps the date part only.</summary>
        public class DateTimeConverterDateOnly : DateTimeConverter
        {
            public DateTimeConverterDateOnly(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// .Date drops the time, so a value at 14:30 becomes midnight of the same day.
            /// </summary>
            protected override object Parse(string from) => ((DateTime)base.Parse(from)).Date;
        }

        /// <summary>Keeps the time of day only, on the date DateTime.MinValue.</summary>
        public class DateTimeConverterTimeOnly : DateTimeConverter
        {
            public DateTimeConverterTimeOnly(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// Only TimeOfDay survives, so input at 14:30 becomes 14:30 on DateTime.MinValue,
            /// whatever date was parsed or defaulted.
            /// </summary>
            protected override object Parse(string from) => DateTime.MinValue.Add(((DateTime)base.Parse(from)).TimeOfDay);
        }

        public class TimeSpanConverter : CultureConverterBase
        {
            public TimeSpanConverter(CultureInfo culture = null) : base(culture) { }
            protected override object Parse(string from) => TimeSpan.Parse(from, Culture);
        }

        public class Int64Converter : CultureConverterBase
        {
            public Int64Converter(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// AllowThousands accepts grouping in the culture's style, so "1,234" is 1234 under
            /// en-US. Values beyond Int64 throw OverflowException, which becomes a
            /// ConvertException.
            /// </summary>
            protected override object Parse(string from) => Int64.Parse(from, NumberStyles.Integer | NumberStyles.AllowThousands, Culture);
        }

        public class Int32Converter : CultureConverterBase
        {
            public Int32Converter(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// Values outside Int32, such as "3000000000", overflow and end in a ConvertException.
            /// </summary>
            protected override object Parse(string from) => Int32.Parse(from, NumberStyles.Integer | NumberStyles.AllowThousands, Culture);
        }

        public class DoubleConverter : CultureConverterBase
        {
            public DoubleConverter(CultureInfo culture = null) : base(culture) { }
            /// <summary>
            /// Float allows a sign, a decimal point and an exponent, in the culture's symbols;
            /// "1,234.5" under en-US is 1234.5, while de-DE expects "1.234,5".
            /// </summary>
            protected override object Parse(string from) => Double.Parse(from, NumberStyles.Float | NumberStyles.AllowThousands, Culture);
        }

        /// <summary>Reads true/false, 1/0, yes/no, on/off, y/n, t/f (any case).</summary>
        public class BooleanConverter : CultureConverterBase
        {
            /// <summary>
            /// The culture is fixed to invariant; this constructor takes no culture.
            /// </summary>
            public BooleanConverter() : base(CultureInfo.InvariantCulture) { }
            protected override object Parse(string from)
            {
                // Matching is on the upper-cased, already trimmed text, so "yes" and "Yes" both
                // give true.
                switch (from.ToUpperInvariant())
                {
                    case "1": case "TRUE": case "YES": case "ON": case "Y": case "T":
                        return true;
                    case "0": case "FALSE": case "NO": case "OFF": case "N": case "F":
                        return false;
                }
                // Boolean.Parse accepts only true and false in any case, which the cases above
                // already catch, so the fallback mostly throws a FormatException that becomes a
                // ConvertException.
                return Boolean.Parse(from);
            }
        }
    }
}
