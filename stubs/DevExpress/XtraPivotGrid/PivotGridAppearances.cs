// Stand-in for DevExpress.XtraPivotGrid.PivotGridAppearances (no registry serves DevExpress): the appearance of each grid element.
using DevExpress.Utils;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridAppearances
    {
        public AppearanceObject Cell { get; } = new AppearanceObject();

        public AppearanceObject GrandTotalCell { get; } = new AppearanceObject();

        public AppearanceObject TotalCell { get; } = new AppearanceObject();

        public AppearanceObject CustomTotalCell { get; } = new AppearanceObject();

        public AppearanceObject DataHeaderArea { get; } = new AppearanceObject();

        public AppearanceObject FieldHeader { get; } = new AppearanceObject();

        public AppearanceObject RowHeaderArea { get; } = new AppearanceObject();

        public AppearanceObject ColumnHeaderArea { get; } = new AppearanceObject();

        public AppearanceObject HeaderArea { get; } = new AppearanceObject();

        public AppearanceObject FieldValue { get; } = new AppearanceObject();

        public AppearanceObject FieldValueGrandTotal { get; } = new AppearanceObject();

        public AppearanceObject FieldValueTotal { get; } = new AppearanceObject();
    }
}
