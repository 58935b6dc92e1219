// Stand-in for DevExpress.XtraPivotGrid.PivotSortMode (no registry serves DevExpress): how a field's values are ordered; Custom asks the CustomFieldSort event.
namespace DevExpress.XtraPivotGrid
{
    public enum PivotSortMode
    {
        Default,
        Value,
        DisplayText,
        Custom
    }
}
