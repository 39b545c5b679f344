/*
 * Exposes a string-keyed dictionary as indexed fields. The key order at construction fixes the
 * schema in m_keyNames. The types come from the initial values and fall back to string. SetObject
 * swaps in the dictionary that GetValue and ClearValues act on.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlreLor.InputOutput.ValueExtractors
{
    public class DictionaryExtractor : IValuesExtractor
    {
        private Dictionary<string, object> m_dict;
        public bool isInitialized => m_keyNames != null;

        public string[] m_keyNames;    // schema, always there
        public Type[] m_valueTypes;     // schema, always there

        /// <summary>
        /// Leaves m_dict null, so SetObject must supply a dictionary before GetValue or ClearValues
        /// are used.
        /// </summary>
        public DictionaryExtractor(string[] keyNames)
        {
            m_keyNames = keyNames; // provided at the construction
            m_valueTypes = new Type[m_keyNames.Length]; // make all strings
            for (var i = 0; i < m_valueTypes.Length; i++)
            {
                m_valueTypes[i] = typeof(string);
            }
        }

        public DictionaryExtractor(Dictionary<string, object> initDict)
        {
            // Key order follows the dictionary's enumeration, and each type comes from the first
            // value, so {"a": 5, "b": null} gives Int32 and String.
            m_keyNames = initDict.Keys.ToArray();
            m_valueTypes = new Type[m_keyNames.Length];
            for (var i = 0; i < m_valueTypes.Length; i++)
            {
                var val = initDict[m_keyNames[i]];
                if (val == null) m_valueTypes[i] = typeof(string);
                else
                    m_valueTypes[i] = val.GetType();
            }

            m_dict = initDict;
        }

        public void SetObject(object o)
        {
            // A null argument or any object that is not a Dictionary<string, object> leaves m_dict
            // null, because the as cast yields null.
            if (o == null)
            {
                m_dict = null;
            }

            var d = o as Dictionary<string, object>;
            m_dict = d;
        }

        public void ClearValues()
        {
            // The keys are copied first because assigning through the indexer while enumerating
            // Keys would invalidate the enumerator.
            var keys = m_dict.Keys.ToList();
            foreach (var key in keys)
            {
                m_dict[key] = null;
            }
        }

        public object GetValue(int index)
        {
            object res = null;
            // A schema key missing from the current dictionary leaves res at null rather than
            // throwing.
            m_dict.TryGetValue(m_keyNames[index], out res);
            return res;
        }

        int IValuesExtractor.GetFieldCount()
        {
            return m_keyNames.Length;
        }

        string IValuesExtractor.GetFieldCaption(int index)
        {
            return m_keyNames[index];
        }

        public int GetFieldIndex(string name)
        {
            var i = 0;
            // Counts positions over m_keyNames, so the index matches the schema whatever the
            // current dictionary holds.
            foreach (var s in m_keyNames)
            {
                if (string.Compare(s, name, true) == 0)
                    return i;

                if (s == name)
                    return i;
                i++;
            }

            return -1;
        }

        System.Type IValuesExtractor.GetFieldType(int index)
        {
            return m_valueTypes[index];
        }

        void IValuesExtractor.Init()
        {
        }
    }
}
