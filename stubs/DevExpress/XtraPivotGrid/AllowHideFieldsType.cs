// Stand-in for DevExpress.XtraPivotGrid.AllowHideFieldsType (no registry serves DevExpress): when the user may hide fields.
namespace DevExpress.XtraPivotGrid
{
    public enum AllowHideFieldsType
    {
        Never,
        WhenCustomizationFormVisible,
        Always
    }
}
