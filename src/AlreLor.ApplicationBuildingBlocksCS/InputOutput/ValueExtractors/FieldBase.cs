/*
 * Describes one field and turns its raw text into a typed value. GetValueFromString trims by
 * TrimMode, truncates to MaxLength, then either converts with Convert.ChangeType to FieldType or
 * hands the text to a ConverterBase. On the no-converter path, empty text maps to a null value decoded from NullValue.
 * A conversion failure either yields that null value when IgnoreConvertExceptions is set, or is
 * rethrown as a ConvertException carrying the text, type and field name.
 */
using System;
using System.Reflection;

using AlreLor.Utilities;

namespace AlreLor.InputOutput.ValueExtractors
{
    /// <summary>
    /// Converted the FieldValueDiscoveryAttribute to FieldBase and expanded support for
    /// simple type conversion.
    /// </summary>
    /// <remarks>
    /// This is an extension of the FieldValueDiscoveryAttribute. If you custmize FieldValueDiscoveryAttribute, make the corresponding changes here.
    /// </remarks>
    public class FieldBase
    {
        /// <summary>
        /// The constructor body runs after property initializers, so NullValue ends up null here
        /// rather than the "" from its initializer.
        /// </summary>
        public FieldBase()
        {
            FieldName = "Field";
            FieldType = typeof (string);
            TrimMode = TrimModeEnum.None;
            Converter = null;
            TrimChars = null;
            NullValue = null;
            CantBeEmpty = false;
            IgnoreConvertExceptions = false;
            MaxLength = 0;
        }

        /// <summary>
        /// Create a field attribute from a reflection property inof
        /// </summary>
        /// <param name="fi"></param>
        public FieldBase(PropertyInfo fi) : this()
        {
            // The converter is chosen from the property's type, and its destination type is
            // recorded so ThrowConvertException can name that type in its error.
            this.FieldName = fi.Name;
            this.FieldType = fi.PropertyType;
            this.Converter = ConvertHelpers.GetDefaultConverter(FieldName ?? fi.Name, FieldType);
            if (Converter != null) Converter.mDestinationType = FieldType;
        }

        #region "  FieldTypes enumeration  "

        public enum ConverterTypeEnum
        {
            String = 1,
            Integer = 2,
            Number = 3,
            DateTime = 4
        }

        #endregion

        #region "  TrimMode enumeration  "

        public enum TrimModeEnum
        {
            // No trim
            None,
            // Both
            Both,
            // Left
            Left,
            // Rigth
            Right
        }

        #endregion

        #region "  Special Properties  "

        /// <summary>
        /// Caches the decoded NullValue on first use; once it is non-null, later changes to
        /// NullValue are not picked up.
        /// </summary>
        private string _nullValue;
        private ConverterTypeEnum _ConverterType = ConverterTypeEnum.String;
        
        public string FieldName { get; set; }
        public Type FieldType { get; set; }


        /// <summary>
        /// Choosing String also forces FieldType back to string; other choices leave FieldType
        /// unchanged.
        /// </summary>
        public ConverterTypeEnum ConverterType {
            get { return _ConverterType; }
            set
            {
                _ConverterType = value;
                if (_ConverterType == ConverterTypeEnum.String)
                    FieldType = typeof (string);
            }
        }

        /// <summary>
        /// Represents the custom converter to be used (instead of simple conversion using Convert.ChangeType)
        /// </summary>
        /// <seealso cref="ConverterBase"/>
        public ConverterBase Converter { get; set; }

        /// <summary>
        /// When true the field will be ignored by the Engine when reading and writing records.
        /// </summary>
        /// <remarks>
        /// Ignored fields MUST contain a suitable default value. 
        /// One easy way to do this is to initialize the field in the class constructor.
        /// </remarks>
        public bool Ignored { get; set; }

        /// <summary>
        /// The default value that will be present in the filed when the fixed length string contains the <see cref="FieldBase.NullValue"/> value.
        /// </summary>
        public string NullValue { get; set; } = "";

        #endregion

        /// <summary>
        /// Decodes NullValue once, returns null when the decoded text is empty, and otherwise
        /// converts that text like a real value, so a NullValue of "0" on an int field yields 0.
        /// </summary>
        private object GetNullValue()
        {
            if (_nullValue == null)
                _nullValue = StringFromCSharp.StringFromCSharpLiteral(NullValue);

            if (String.IsNullOrEmpty(_nullValue))
            {
                return null;    // Allow null
            }
            
            if (Converter == null)
            {
                return Convert.ChangeType(_nullValue, FieldType);
            }
            else
            {
                return Converter.StringToField(_nullValue); // trust the converter to handle NULL
            }
        }

        #region "  TrimMode  "

        /// <summary>
        /// Indicates the side of the field where the remove chars will be removed.
        /// </summary>
        public TrimModeEnum TrimMode { get; set; }

        /// <summary>
        /// When <see cref="FieldBase.TrimMode"/> is different of <see cref="TrimModeEnum.None"/>, this characters will be removed from the field in the indicated side.
        /// </summary>
        public char[] TrimChars { get; set; }

        #endregion

        #region "  MustBeFilled  "

        /// <summary>
        /// When true the field must be populated in the string of we'll get an error.
        /// </summary>
        public bool CantBeEmpty { get; set; }

        #endregion

        #region "  IgnoreConvertExceptions  "

        /// <summary>
        /// Indicates that any conversion (value to string or string to value) exception will be
        /// ignored and the <see cref="FieldBase.NullValue"/> value will be used as the link value.
        /// </summary>
        /// <remarks>
        /// This mostly useful for numeric fields, when created, it would usually have some spaces 
        /// in it because the number size isn't fixed and that exception can be ignored.
        /// </remarks>
        public bool IgnoreConvertExceptions { get; set; }
        #endregion

        #region "  MaxLength  "

        /// <summary>Length to truncate the field to.</summary>
        /// <value>character length or zero to not truncate</value>
        public int MaxLength { get; set; }

        /// <summary>This will be used while reporting to create the propertyname-caption collection</summary>
        public string FieldCaption { get; set; }

        /// <summary>
        /// Cuts to MaxLength characters only when MaxLength is positive, so with MaxLength 3
        /// "abcdef" becomes "abc", and 0 leaves every string whole.
        /// </summary>
        private string TruncateString(string extractedString)
        {
            if (MaxLength > 0 && extractedString != null && extractedString.Length > MaxLength)
                return extractedString.Substring(0, MaxLength);
            return extractedString;
        }
        #endregion

        /// <summary>
        /// Any exception from trimming, the empty check or conversion lands in the single catch
        /// below, which applies IgnoreConvertExceptions uniformly.
        /// </summary>
        public object GetValueFromString(string extractedString)
        {

            try
            {
                extractedString = TrimString(extractedString);
                extractedString = TruncateString(extractedString);

                if (Converter == null)
                {
                    // CantBeEmpty is enforced only on this no-converter path; with a converter set
                    // it is not checked.
                    if (CantBeEmpty && string.IsNullOrEmpty(extractedString))
                        throw new InvalidOperationException("The value is empty and must be populated.");
                    if (string.IsNullOrEmpty(extractedString))
                    {
                        return GetNullValue();
                    }
                    else
                    {
                        return Convert.ChangeType(extractedString, FieldType);
                    }
                }
                else
                {
                    // With a converter, empty text goes to the null value unless the converter
                    // reports CustomNullHandling; then the converter itself receives the empty or
                    // null text.
                    if (!this.Converter.CustomNullHandling && string.IsNullOrEmpty(extractedString))
                        return GetNullValue();
                    else
                        return Converter.StringToField(extractedString);
                }
            }
            catch(Exception ex)
            {
                if (IgnoreConvertExceptions)
                    return GetNullValue();
                else
                {
                    ConvertException emsg;
                    // Converters from this assembly pass their message through unchanged, while a
                    // converter from another assembly gets its type name and the exception type
                    // prefixed, such as "The custom field converter: X throws an FormatException
                    // with the message: ...".
                    if (Converter == null || Converter.GetType().Assembly == typeof(FieldBase).Assembly)
                        emsg = new ConvertException(extractedString, FieldType, FieldName, ex.Message, ex);
                    else
                        emsg = new ConvertException(extractedString, FieldType, FieldName,
                            "The custom field converter: " + Converter.GetType().Name + " throws an " +
                            ex.GetType().Name + " with the message: " + ex.Message, ex);

                    throw emsg;
                }
            }
        }
        /// <summary>
        /// A null TrimChars makes Trim, TrimStart and TrimEnd remove white space.
        /// </summary>
        private string TrimString(string extractedString)
        {
            switch (TrimMode)
            {
                case TrimModeEnum.None:
                    return extractedString;
                case TrimModeEnum.Both:
                    return extractedString.Trim(TrimChars);
                case TrimModeEnum.Left:
                    return extractedString.TrimStart(TrimChars);
                case TrimModeEnum.Right:
                    return extractedString.TrimEnd(TrimChars);
                default:
                    // Reached only when TrimMode holds a value cast from outside the enum's named
                    // members.
                    throw new Exception("Trim mode invalid in FieldBase.TrimString -> " + TrimMode.ToString());
            }
        }
        
        /// <summary>
        /// Clone this object.  Hard wired can be refactored.
        /// </summary>
        /// <returns></returns>
        public FieldBase Clone()
        {
            // The copy is shallow: Converter and the TrimChars array are shared with the original.
            // ConverterType and the cached null value are not carried over.
            return new FieldBase
                   {
                       FieldType = this.FieldType, Converter = this.Converter,
                       NullValue = NullValue, TrimMode = TrimMode, TrimChars = TrimChars,
                       Ignored = Ignored, FieldName = FieldName, CantBeEmpty = CantBeEmpty,
                       FieldCaption = this.FieldCaption, IgnoreConvertExceptions = this.IgnoreConvertExceptions, MaxLength = MaxLength
                   };
        }
        public override string ToString()
        { // Needed for troubleshooting
            return FieldName + $" ({FieldType.Name})";
        }
    }
}
