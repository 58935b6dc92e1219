// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsCustomization (no registry serves DevExpress): what the user may change.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsCustomization
    {
        public AllowHideFieldsType AllowHideFields { get; set; } = AllowHideFieldsType.WhenCustomizationFormVisible;

        public bool AllowPrefilter { get; set; } = true;
    }
}
