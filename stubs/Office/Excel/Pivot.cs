// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    /// <summary>Pivot tables are laid out but not computed: the fields keep their settings.</summary>
    [ComVisible(true)]
    public class PivotCaches
    {
        public PivotCache Add(object sourceType, object sourceData) => new PivotCache();
    }

    [ComVisible(true)]
    public class PivotCache
    {
        public PivotTable CreatePivotTable(object tableDestination, object tableName = null) => new PivotTable();
    }

    [ComVisible(true)]
    public class PivotTable
    {
        private readonly Dictionary<string, PivotField> fields = new Dictionary<string, PivotField>(System.StringComparer.OrdinalIgnoreCase);

        public PivotField PivotFields(string name)
        {
            if (!fields.TryGetValue(name, out var f)) fields[name] = f = new PivotField { Name = name };
            return f;
        }
    }

    [ComVisible(true)]
    public class PivotField
    {
        public string Name { get; set; }
        public object Orientation { get; set; }
        public object Position { get; set; }
        public object Function { get; set; }
    }
}
