// Stand-in for DevExpress.XtraPivotGrid.FieldFilterPopupMode (no registry serves DevExpress): the style of the field filter popup.
namespace DevExpress.XtraPivotGrid
{
    public enum FieldFilterPopupMode
    {
        Default,
        Classic,
        Excel
    }
}
