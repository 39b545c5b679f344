/*
 * Base for extractors that split one line of text into Fields. SetObject turns the object into a
 * string, resets the per-field value buffer to nulls and calls the subclass Parse. Parse passes
 * each raw piece to SetFieldValue, where the matching FieldBase converts it, and GetValue then
 * reads the buffer. Conversions use ConversionCultureInfo, the current culture unless a valid
 * culture name is given. The buffer is sized once from Fields, so Fields must be complete before
 * the first SetObject.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace AlreLor.InputOutput.ValueExtractors
{
    public abstract class StringValueExtractorBase : IValuesExtractor
    {
        public List<FieldBase> Fields { get; set; } = new List<FieldBase>();
        private object[] m_Values;
        public List<string> ReservedFieldNames { get; set; } = new List<string>();


        protected StringValueExtractorBase()
        {

        }

        protected StringValueExtractorBase(string converterCulture)
        {
            // A blank name keeps the current culture; an unknown name throws, and the error is
            // swallowed unless a debugger is attached, leaving the current culture in place.
            if (string.IsNullOrWhiteSpace(converterCulture)) return;
            try
            {
                ConversionCultureInfo = CultureInfo.GetCultureInfo(converterCulture?.Trim());
                 }
            catch
            {
                // Specified converter culture is invalid so allow execption to pass
                if (System.Diagnostics.Debugger.IsAttached)
                    throw;
            }
        }

        public abstract void Init();

        protected abstract void Parse(string s);

        protected CultureInfo ConversionCultureInfo = CultureInfo.CurrentCulture;

        #region "  IValuesExtractor  "

        public virtual void SetObject(object o)
        {
            //  get string..  this needs to be defined by the subclass
            var s = o?.ToString();

            // Sized from Fields.Count on the first call only; fields added afterwards get no slot
            // in the buffer.
            if (m_Values == null)
            {
                m_Values = new object[Fields.Count];
            }

            // Clearing on every call stops values from a previous line from surviving when the new
            // line supplies fewer pieces.
            for (var i = 0; i < m_Values.Length; i++)
            {
                m_Values[i] = null;
            }

            // BLANK VALUES
            if (string.IsNullOrWhiteSpace(s))
            {
                // Return all nulls
                return;
            }

            // Null or whitespace-only input has already returned, so Parse only ever sees text
            // with content and a cleared buffer.
            Parse(s);
        }

        public virtual int GetFieldCount()
        {
            return Fields.Count;
        }

        public FieldBase GetField(int index)
        {
            return Fields[index];
        }

        /// <summary>
        /// The match is case-insensitive and the first match wins; a blank name, or no match, gives
        /// -1.
        /// </summary>
        public int GetFieldIndex(string name)
        {
            if (string.IsNullOrWhiteSpace(name)) return -1;
            var index = 0;
            foreach (var fld in Fields)
            {
                if (string.Compare(fld.FieldName, name, true) == 0)
                {
                    return index;
                }
                index++;
            }
            return -1;
        }

        /// <summary>
        /// The caption falls back to FieldName when FieldCaption is null or empty.
        /// </summary>
        public virtual string GetFieldCaption(int index)
        {
            var fld = GetField(index);
            if (!string.IsNullOrEmpty(fld.FieldCaption))
                return fld.FieldCaption;
            else
                return fld.FieldName;
        }

        public virtual Type GetFieldType(int index)
        {
            return GetField(index).FieldType;
        }

        /// <summary>
        /// Holds the converted value from the most recent SetObject, or null for a blank line or a
        /// field Parse did not set.
        /// </summary>
        public virtual object GetValue(int index)
        {
            return m_Values[index];
        }

        #endregion

        /// <summary>
        /// Pieces beyond the defined Fields are ignored silently, so a line with extra columns
        /// still parses.
        /// </summary>
        protected virtual void SetFieldValue(int index, string value)
        {
            if (index < Fields.Count)
            {
                m_Values[index] = Fields[index].GetValueFromString(value);
            }
        }

    /// <summary>
    /// Membership is tested case-insensitively, so "Date" matches a reserved "date".
    /// </summary>
    protected bool IsReservedFieldName(string fieldName)
        {
            return ReservedFieldNames.Any(f => string.Compare(f, fieldName, true) == 0);
        }
    }
}
