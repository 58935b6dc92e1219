// Stand-in for DevExpress.XtraPivotGrid.FilterPopupToolbarButtons (no registry serves DevExpress): the buttons of the filter popup toolbar.
namespace DevExpress.XtraPivotGrid
{
    [System.Flags]
    public enum FilterPopupToolbarButtons
    {
        None = 0,
        ShowOnlyAvailableItems = 1,
        ShowNewValues = 2,
        IncrementalSearch = 4,
        MultiSelection = 8,
        RadioMode = 16,
        InvertFilter = 32
    }
}
