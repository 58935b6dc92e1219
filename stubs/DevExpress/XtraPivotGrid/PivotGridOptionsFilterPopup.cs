// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsFilterPopup (no registry serves DevExpress): options of the field filter popup.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsFilterPopup
    {
        public FilterPopupToolbarButtons ToolbarButtons { get; set; } =
            FilterPopupToolbarButtons.ShowOnlyAvailableItems | FilterPopupToolbarButtons.InvertFilter;

        public FieldFilterPopupMode FieldFilterPopupMode { get; set; }
    }
}
