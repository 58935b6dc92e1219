// Stand-in for DevExpress.XtraLayout.ColumnDefinitions (no registry serves DevExpress): the
// columns of a table group, left to right.
using System.Collections.ObjectModel;

namespace DevExpress.XtraLayout
{
    public class ColumnDefinitions : Collection<ColumnDefinition>
    {
        public void AddRange(ColumnDefinition[] definitions)
        {
            foreach (var definition in definitions)
            {
                Add(definition);
            }
        }
    }
}
