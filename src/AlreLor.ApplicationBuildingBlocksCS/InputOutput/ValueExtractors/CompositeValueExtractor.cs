using System;
using System.Collections.Generic;
using System.Linq;

namespace AlreLor.InputOutput.ValueExtractors
{
    /// <summary>
    /// Combine multiple value sources in a single one.
    /// For example combines a dbase and an excel file to generate a java or a csv file. 
    /// Or combining two dbase classes.
    /// </summary>
    public class CompositeValueExtractor : IValuesExtractor
    {
        public List<IValuesExtractor> ValueExtractors { get; set; } = new List<IValuesExtractor>();
        public List<CalculatedField> CalculatedFields { get; set; } = new List<CalculatedField>();

        string[] m_FieldNames;
        Type[] m_FieldTypes;
        IValuesExtractor[] m_FieldValueExtractor;
        int[] m_FieldInternalIndexeInValueExtractor;
        int m_MainValueExtractor;

        object m_Object;

        /// <summary>
        /// Returns the count of fields.
        /// if CalculatedFields is empty it returns the sum of all values extractors.
        /// If CalculatedFields is not empty it returns the sum of all values extractors and count of caclulated fields.
        /// </summary>
        public virtual int GetFieldCount()
        {
            if (CalculatedFields.Count == 0)
            {
                return m_FieldNames.Length;
            } else
            {
                return m_FieldNames.Length + CalculatedFields.Count;
            }
        }

        /// <summary>
        /// Returns the field index for a field name (case insensitiv bases).
        /// Search all fields from all value extractors and the calculated fields.
        /// </summary>
        public int GetFieldIndex(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return -1;
            }
            for (var i = 0; i < m_FieldNames.Length; i++)
            {
                if (string.Compare(m_FieldNames[i], name, true) == 0)
                {
                    return i;
                }
            }

            if (CalculatedFields.Count == 0)
            {
                return -1;
            }

            for (var i = 0; i < CalculatedFields.Count; i++)
            {
                if (string.Compare(CalculatedFields[i].FieldName, name, true) == 0)
                {
                    return m_FieldNames.Length + i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Return the field caption for a zero based index.
        /// If index < sum of fields from all value extractors it return the field name from that array extractors.
        /// If index >= sum of all value extractors fields it return the name of the calculated field.
        /// That order is important! Means calculated fields will be append to the end of the virutal field array.
        /// </summary>
        public string GetFieldCaption(int index)
        {
            if (index < m_FieldNames.Length)
            {
                return m_FieldNames[index];
            }
            else if (CalculatedFields.Count > 0)
            {
                return CalculatedFields[index - m_FieldNames.Length].FieldName;
            }
            throw new IndexOutOfRangeException($"Index out of range in GetFieldCaption({index}). Max index {CalculatedFields.Count + m_FieldNames.Length}.");
        }

        /// <summary>
        /// For given field index returns the type
        /// If index < sum of all fields from all value extractors it returns the field type from the value extractor.
        /// Otherwise it returns the type of the calculated fields.
        /// </summary>
        public System.Type GetFieldType(int index)
        {
            if (index < m_FieldTypes.Length)
            {
                return m_FieldTypes[index];
            }
            else if (CalculatedFields.Count > 0)
            {
                return CalculatedFields[index - m_FieldNames.Length].FieldType;
            }
            throw new IndexOutOfRangeException($"Index out of range in GetFieldType({index}). Max index {CalculatedFields.Count + m_FieldNames.Length}.");
        }

        /// <summary>
        /// Returns value for given field index.
        /// If index < sum of all fields from all value extractors. It returns the value from corresponding value extractor.
        /// Otherwise it return the value of the calculated field.
        /// Important: No matter if what kind of type of value returns the value extractor. It must be castable to the type which returns GetFieldType.
        /// It must be castable, because later it will be converted to the type returnes by GetFieldType.
        /// We can't garante that the value types are the same as in GetFieldType therefore we need converis.
        /// E.g. imagine a dBase file and a sqlserver database. Thei may have a date field with different types.
        /// But it have to be castable to the DateTime type whcih is returned by GetFieldType.
        /// </summary>
        public object GetValue(int index)
        {
            if (index < m_FieldTypes.Length)
            {
                return m_FieldValueExtractor[index].GetValue(m_FieldInternalIndexeInValueExtractor[index]);
            }
            else if (CalculatedFields.Count > 0)
            {
                return CalculatedFields[index - m_FieldNames.Length].Calculate(this, m_Object);
            }
            throw new IndexOutOfRangeException($"Index out of range in GetFieldCaption({index}). Max index {CalculatedFields.Count + m_FieldNames.Length}.");
        }

        /// <summary>
        /// Initialize each value extractor and build a list of their fields.
        /// Remmeber which value extractor has served the field.
        /// Finaly call init for each calculated field.
        /// </summary>
        public void Init()
        {
            List<string> fieldNames = new List<string>();
            List<Type> fieldTypes = new List<Type>();
            List<IValuesExtractor> fieldValuesExtractor = new List<IValuesExtractor>();
            List<int> fieldInternalIndex = new List<int>();

            int overallIndex = 0;
            foreach (var valueExtractor in ValueExtractors)
            {
                valueExtractor.Init();
                int fieldCount = valueExtractor.GetFieldCount();
                for (int index = 0; index < fieldCount; index++)
                {
                    var fieldName = valueExtractor.GetFieldCaption(index);
                    var newFieldName = fieldName;
                    int counter = 1;
                    while (fieldNames.Any(x => x == newFieldName))
                    {
                        newFieldName = $"{fieldName}{counter}";
                        counter++;
                    }
                    fieldNames.Add(newFieldName);
                    fieldTypes.Add(valueExtractor.GetFieldType(index));
                    fieldValuesExtractor.Add(valueExtractor);
                    fieldInternalIndex.Add(index);
                    overallIndex++;
                }
            }

            if (this.CalculatedFields != null)
            {
                List<string> calcFieldNames = new List<string>();
                foreach (var calcField in CalculatedFields)
                {
                    var newFieldName = calcField.FieldName;
                    int counter = 1;
                    while (fieldNames.Any(x => x == newFieldName) || calcFieldNames.Any(x => x == newFieldName))
                    {
                        newFieldName = $"{calcField.FieldName}{counter}";
                        counter++;
                    }
                    calcField.FieldName = newFieldName;
                    calcFieldNames.Add(newFieldName);
                }
            }

            m_FieldNames = fieldNames.ToArray();
            m_FieldTypes = fieldTypes.ToArray();
            m_FieldValueExtractor = fieldValuesExtractor.ToArray();
            m_FieldInternalIndexeInValueExtractor = fieldInternalIndex.ToArray();
        }

        private void SetMainValueExtractor(IValuesExtractor valueExtracotr)
        {
            int index = 0;
            foreach (var valueExtractor in ValueExtractors)
            {
                if (valueExtractor == valueExtracotr)
                {
                    break;
                }
                index++;
            }
            m_MainValueExtractor = index;
        }

        /// <summary>
        /// Set the main extractor which whats not be set by a class user.
        /// This main extractor may be refreshed by the owner itself.
        /// And the class owner can recalc the CalculatedFields.
        /// </summary>
        /// <param name="o"></param>
        public void SetObject(object o)
        {
            ValueExtractors[m_MainValueExtractor].SetObject(o);
            m_Object = o;
        }
    }
}
