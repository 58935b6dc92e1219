// Stand-in for DevExpress.XtraPivotGrid.PivotGridFormatRuleCollection (no registry serves DevExpress): the grid's conditional formats.
using System.Collections.ObjectModel;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridFormatRuleCollection : Collection<PivotGridFormatRule>
    {
        private readonly PivotGridControl _owner;

        internal PivotGridFormatRuleCollection(PivotGridControl owner)
        {
            _owner = owner;
        }

        protected override void InsertItem(int index, PivotGridFormatRule item)
        {
            item.Owner = _owner;
            base.InsertItem(index, item);
        }
    }
}
