/*
 * Abstract contract for field converters. StringToField parses text, and FieldToString formats a
 * value back, with null becoming an empty string. CustomNullHandling decides whether FieldBase
 * sends empty text to its own null value instead of to the converter.
 */
using System;

namespace AlreLor.InputOutput.ValueExtractors
{

    /// <summary>Base class for implementing convert from fields to strings and viceversa</summary>
    public abstract class ConverterBase
    {
         /// <summary>
         /// Used by ThrowConvertException to name the target type; FieldBase's reflection
         /// constructor fills it from the property type.
         /// </summary>
         internal Type mDestinationType;

        /// <summary>
        /// Convert a string to a field value.
        /// </summary>
        /// <param name="from"></param>
        /// <returns></returns>
        public abstract object StringToField(string from);

        /// <summary>
        /// Convert a value into a string
        /// </summary>
        /// <param name="from">value extracted from the log file</param>
        /// <returns></returns>
        public virtual string FieldToString(object from)
        {
            // Null is formatted as an empty string by default; derived converters can override
            // this method to change that.
            if (from == null)
            {
                // This is available for custom handlers to override the default behavior
                // which is to return an empty string
                return string.Empty;
            }
            return from.ToString();
        }

        /// <summary>
        /// Declare that this converter handles Custom Null Values and this class doesn't need go to the 
        /// FieldBase.GetValueFromString(), asking for the NullValue property, and just go ahead with the 
        /// conversion.
        /// If is needed, override this property in the derived converter.
        /// </summary>
        protected internal virtual bool CustomNullHandling
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Always throws; derived converters call it to report text they cannot parse, tagged with
        /// the destination type.
        /// </summary>
        protected void ThrowConvertException(string from, string errorMsg)
        {
            throw new ConvertException(from, mDestinationType, errorMsg);
        }
    }
}
