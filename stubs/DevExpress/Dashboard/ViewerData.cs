// Stand-in for DevExpress.DashboardCommon.ViewerData: the rows under a dashboard item as axes, dimensions and measures.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace DevExpress.DashboardCommon.ViewerData
{
    public class DimensionDescriptor
    {
        internal DimensionDescriptor(string id, string name) { ID = id; Name = name; }
        public string ID { get; }
        public string Name { get; }
    }

    public class MeasureDescriptor
    {
        internal MeasureDescriptor(string id, string name, string column) { ID = id; Name = name; Column = column; }
        public string ID { get; }
        public string Name { get; }
        internal string Column { get; }
    }

    /// <summary>A point on an axis: a value for each dimension of the axis.</summary>
    public class AxisPoint
    {
        internal AxisPoint(string axisName, IDictionary<string, object> values) { AxisName = axisName; Values = values; }
        public string AxisName { get; }
        internal IDictionary<string, object> Values { get; }
        public DimensionValue GetDimensionValue(DimensionDescriptor dimension) =>
            dimension != null && Values.TryGetValue(dimension.ID, out var v) ? new DimensionValue(v) : null;
    }

    /// <summary>Rows of an item's data, grouped on named axes; slicing narrows the rows to a point.</summary>
    public class MultiDimensionalData
    {
        readonly DataTable m_Table;
        readonly List<DataRow> m_Rows;
        readonly Dictionary<string, List<DimensionDescriptor>> m_Axes;
        readonly List<MeasureDescriptor> m_Measures;

        internal MultiDimensionalData(DataTable table, IEnumerable<DataRow> rows, Dictionary<string, List<DimensionDescriptor>> axes, List<MeasureDescriptor> measures)
        {
            m_Table = table; m_Rows = rows.ToList(); m_Axes = axes; m_Measures = measures;
        }

        internal IReadOnlyList<DataRow> Rows => m_Rows;
        internal DataTable Table => m_Table;

        public IList<string> GetAxisNames() => m_Axes.Keys.ToList();
        public IList<DimensionDescriptor> GetDimensions(string axisName) =>
            m_Axes.TryGetValue(axisName ?? "", out var d) ? d : new List<DimensionDescriptor>();
        public IList<MeasureDescriptor> GetMeasures() => m_Measures;

        public MultiDimensionalData GetSlice(AxisPoint point)
        {
            if (point == null) return this;
            var rows = m_Rows.Where(r => point.Values.All(kv => m_Table.Columns.Contains(kv.Key) && Equals(Norm(r[kv.Key]), Norm(kv.Value))));
            return new MultiDimensionalData(m_Table, rows, m_Axes, m_Measures);
        }

        /// <summary>Count of rows, or the sum of a numeric column, over the rows of this slice.</summary>
        public MeasureValue GetValue(MeasureDescriptor measure)
        {
            // The measure's summary type plays no part here: a known column is always summed and
            // any other measure counts rows. DevExpress viewer data returns each value already
            // aggregated the way the measure is configured, for example as an average or a
            // minimum.
            if (measure == null || string.IsNullOrEmpty(measure.Column) || !m_Table.Columns.Contains(measure.Column))
                return new MeasureValue(m_Rows.Count);
            decimal sum = 0;
            foreach (var r in m_Rows)
                if (!(r[measure.Column] is DBNull)) try { sum += Convert.ToDecimal(r[measure.Column]); } catch (Exception) { }
            return new MeasureValue(sum);
        }

        static object Norm(object v) => v is DBNull ? null : v;
    }
}
