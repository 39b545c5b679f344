/*
 * Raised when the text of a field cannot be converted to the field's type.
 */
using System;

namespace AlreLor.InputOutput.ValueExtractors
{
    public class ConvertException : Exception
    {
        public string FieldStringValue { get; private set; }
        public Type FieldType { get; private set; }
        public string FieldName { get; private set; }

        /// <summary>
        /// Leaves FieldName null and sets no inner exception.
        /// </summary>
        public ConvertException(string from, Type destinationType, string errorMsg)
            : this(from, destinationType, null, errorMsg, null)
        {
        }

        /// <summary>
        /// Converting "abc" to Int32 for field Age gives "Error converting 'abc' to type Int32
        /// (field Age). " followed by errorMsg. A null type formats as an empty name.
        /// </summary>
        public ConvertException(string from, Type destinationType, string fieldName, string errorMsg, Exception innerEx)
            : base(string.Format("Error converting '{0}' to type {1}{2}. {3}", from, destinationType?.Name,
                string.IsNullOrEmpty(fieldName) ? "" : " (field " + fieldName + ")", errorMsg), innerEx)
        {
            FieldStringValue = from;
            FieldType = destinationType;
            FieldName = fieldName;
        }
    }
}
