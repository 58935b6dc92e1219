// Stand-in for DevExpress.XtraPivotGrid.Customization.CustomizationFormStyle (no registry serves DevExpress): the layout of the field list window.
namespace DevExpress.XtraPivotGrid.Customization
{
    public enum CustomizationFormStyle
    {
        Simple,
        Excel2007
    }
}
