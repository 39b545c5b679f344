/*
 * A field whose value is produced by a delegate that receives an extractor and an object, instead
 * of being parsed from text; its name also serves as its caption.
 */
using System;

namespace AlreLor.InputOutput.ValueExtractors
{
    public class CalculatedField : FieldBase
    {
        public Func<IValuesExtractor, object, object> Calculate { get; private set; }

        public CalculatedField(string name, System.Type ReturnT, Func<IValuesExtractor, object, object> calc)
        {
            this.FieldName = name;
            this.Calculate = calc;
            this.FieldName = name;
            this.FieldType = ReturnT;
            this.FieldCaption = name;
        }
    }
}
