/*
 * Pairs a field definition with the extractor and column index it is read from; the wrapped
 * definition is held in Field, while the inherited FieldBase properties keep their defaults.
 */
namespace AlreLor.InputOutput.ValueExtractors
{
    /// <summary>
    /// A field bound to the value extractor and index it is read from.
    /// </summary>
    public class FieldWithValueExtractor : FieldBase
    {
        public IValuesExtractor ValueExtractor { get; private set; }
        public int Index { get; private set; }
        public FieldBase Field { get; private set; }

        public FieldWithValueExtractor(FieldBase fld, IValuesExtractor ve, int index)
        {
            this.ValueExtractor = ve;
            this.Index = index;
            this.Field = fld;
        }
    }
}
