// Stand-in for DevExpress.XtraLayout.RowDefinitions (no registry serves DevExpress): the rows of
// a table group, top to bottom.
using System.Collections.ObjectModel;

namespace DevExpress.XtraLayout
{
    public class RowDefinitions : Collection<RowDefinition>
    {
        public void AddRange(RowDefinition[] definitions)
        {
            foreach (var definition in definitions)
            {
                Add(definition);
            }
        }
    }
}
