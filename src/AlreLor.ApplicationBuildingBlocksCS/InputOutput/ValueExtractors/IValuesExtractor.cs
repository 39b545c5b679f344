/*
 * Contract of every value extractor: a fixed list of typed fields (Init builds it), read for the
 * current object given to SetObject.
 */
using System;

namespace AlreLor.InputOutput.ValueExtractors
{
    public interface IValuesExtractor
    {
        void Init();
        int GetFieldCount();
        string GetFieldCaption(int index);
        Type GetFieldType(int index);
        int GetFieldIndex(string name);
        object GetValue(int index);
        void SetObject(object o);
    }
}
