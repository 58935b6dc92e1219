// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsMenu (no registry serves DevExpress): context menu options.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsMenu
    {
        public bool EnableFormatRulesMenu { get; set; }
    }
}
