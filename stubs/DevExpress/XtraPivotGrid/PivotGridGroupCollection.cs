// Stand-in for DevExpress.XtraPivotGrid.PivotGridGroupCollection (no registry serves DevExpress): the grid's field groups.
using System.Collections.ObjectModel;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridGroupCollection : Collection<PivotGridGroup>
    {
        public void AddRange(PivotGridGroup[] groups)
        {
            foreach (var group in groups)
            {
                Add(group);
            }
        }
    }
}
