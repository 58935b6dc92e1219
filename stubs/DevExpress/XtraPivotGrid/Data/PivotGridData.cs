// Stand-in for DevExpress.XtraPivotGrid.Data.PivotGridData (no registry serves DevExpress): the fields and options of a grid as its
// helpers see them.
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraPivotGrid.Data
{
    public class PivotGridData
    {
        public PivotGridData()
        {
        }

        public PivotGridData(IViewInfoControl control)
        {
            PivotGrid = control?.PivotGrid;
        }

        public PivotGridControl PivotGrid { get; }

        public PivotGridOptionsView OptionsView => PivotGrid?.OptionsView ?? new PivotGridOptionsView();

        public PivotGridOptionsFilterPopup OptionsFilterPopup => PivotGrid?.OptionsFilterPopup ?? new PivotGridOptionsFilterPopup();

        public IEnumerable<PivotGridField> Fields => PivotGrid?.Fields ?? Enumerable.Empty<PivotGridField>();
    }
}
