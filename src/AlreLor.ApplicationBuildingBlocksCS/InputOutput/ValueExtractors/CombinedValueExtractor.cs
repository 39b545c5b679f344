/*
 * Presents several IValuesExtractor instances as one extractor whose fields are the
 * case-insensitive union of theirs, while values come from whichever extractor is currently
 * active. Init builds the union from ValueExtractors, and SetActiveValueExtractor maps each union
 * field to the chosen extractor's own index. SetObject and GetValue then go through that
 * extractor, so the calls have to happen in that order.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace AlreLor.InputOutput.ValueExtractors
{
    public class CombinedValueExtractor: IValuesExtractor
    {
        string[] m_FieldNames;
        Type[] m_FieldTypes;
        IValuesExtractor m_ActiveVE;
        int[] m_FieldNamesToActiveVeMap;
        object m_Object;

        /// <summary>
        /// Must be filled before Init; its keys select the active extractor.
        /// </summary>
        public ConcurrentDictionary<string, IValuesExtractor> ValueExtractors { get; set; }

        public virtual int GetFieldCount()
        {
            return m_FieldNames.Length;
        }

        public int GetFieldIndex(string name)
        {
            if (string.IsNullOrWhiteSpace(name)) return -1;

            for (int i = 0; i < m_FieldNames.Length; i++)
            {
                if (string.Compare(m_FieldNames[i], name, true) == 0)
                    return i;
            }
            return -1;
        }

        public string GetFieldCaption(int index)
        {
            // Only the upper bound is checked; a negative index fails in the array access itself.
            if (index < m_FieldNames.Length)
                return m_FieldNames[index];
            throw new IndexOutOfRangeException(string.Format("Index out of range in GetFieldCaption({0}). Max index {1}.", index, m_FieldNames.Length));
        }

        public Type GetFieldType(int index)
        {
            if (index < m_FieldTypes.Length)
                return m_FieldTypes[index];
            throw new IndexOutOfRangeException(string.Format("Index out of range in GetFieldType({0}). Max index {1}.", index, m_FieldNames.Length));
        }

        public object GetValue(int index)
        {
            if (index < m_FieldTypes.Length)
            {
                // Union fields that the active extractor lacks map to -1 and read as null.
                var aIndex = m_FieldNamesToActiveVeMap[index];
                if (aIndex < 0) return null; // not found
                return m_ActiveVE.GetValue(aIndex);
            }
            throw new IndexOutOfRangeException(string.Format("Index out of range in GetFieldCaption({0}). Max index {1}.", index, m_FieldNames.Length));
        }

        /// <summary>
        /// Visits field 0 of every extractor, then field 1, and so on, adding a name only if no
        /// case-insensitive match already exists. The first extractor in the dictionary's
        /// enumeration order to supply a name therefore also fixes its type. For example, A (Id,
        /// Name) and B (id, Date, X) give Id, Name, Date, X.
        /// </summary>
        public void Init()
        {
            List<string> names = new List<string>();
            List<Type> types = new List<Type>();
            
            int filedIndex = 0;
            bool more = true;
            while (more)//merge all vlaue extractors fields
            {
                more = false;
                foreach (var veKV in this.ValueExtractors)
                {
                    var ve = veKV.Value;
                    if (ve.GetFieldCount() > filedIndex)
                    {
                        more = true;
                        var fldName = ve.GetFieldCaption(filedIndex);
                        var type = ve.GetFieldType(filedIndex);
                        if (!names.Any(x => (string.Compare(x, fldName, true) == 0)))
                        {
                            names.Add(fldName);
                            types.Add(type);
                        }
                    }
                }
                filedIndex++;
            }

            m_FieldNames = names.ToArray();
            m_FieldTypes = types.ToArray();
        }

        public bool SetActiveValueExtractor(string key)
        {
            // On a missing key this returns false, and TryGetValue's out parameter leaves
            // m_ActiveVE null while the previous map stays in place.
            if (this.ValueExtractors.TryGetValue(key,out m_ActiveVE))
            {
                m_FieldNamesToActiveVeMap = new int[m_FieldNames.Length];
                for (int i = 0; i < m_FieldNamesToActiveVeMap.Length; i++)
                {
                    m_FieldNamesToActiveVeMap[i] = m_ActiveVE.GetFieldIndex(m_FieldNames[i]);
                }
                return true;
            }
            return false;
        }

        public void SetObject(object o)
        {
            // Requires a successful SetActiveValueExtractor first, since the object is handed to
            // the active extractor.
            m_ActiveVE.SetObject(o);
            m_Object = o;
        }
    }
}
