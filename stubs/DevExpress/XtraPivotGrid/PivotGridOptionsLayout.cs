// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsLayout (no registry serves DevExpress): what SaveLayoutToStream writes and
// RestoreLayoutFromStream reads.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsLayout
    {
        public PivotGridOptionsColumnLayout Columns { get; } = new PivotGridOptionsColumnLayout();

        public bool StoreFormatRules { get; set; }

        /// <summary>Whether field names, captions, folders and formats are stored.</summary>
        public bool StoreDataSettings { get; set; } = true;

        public PivotGridResetOptions ResetOptions { get; set; }

        public bool StoreLayoutOptions { get; set; }

        public bool StoreAllOptions { get; set; }

        public bool AddNewGroups { get; set; }

        public bool StoreAppearance { get; set; }
    }
}
