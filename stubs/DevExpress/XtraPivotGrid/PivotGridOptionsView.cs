// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsView (no registry serves DevExpress): display options of the grid.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsView
    {
        public bool ShowFilterHeaders { get; set; } = true;

        public bool ShowFilterSeparatorBar { get; set; } = true;

        public PivotTotalsLocation ColumnTotalsLocation { get; set; } = PivotTotalsLocation.Far;

        public bool ShowCustomTotalsForSingleValues { get; set; }

        public bool ShowGrandTotalsForSingleValues { get; set; }

        public bool ShowTotalsForSingleValues { get; set; }

        /// <summary>Whether the field list groups fields into folders.</summary>
        public bool GroupFieldsInCustomizationWindow { get; set; } = true;
    }
}
