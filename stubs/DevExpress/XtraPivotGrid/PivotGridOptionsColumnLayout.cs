// Stand-in for DevExpress.XtraPivotGrid.PivotGridOptionsLayout.Columns (no registry serves DevExpress): how saved fields are merged
// with the grid's fields on restore.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridOptionsColumnLayout
    {
        /// <summary>Whether saved fields the grid lacks are added.</summary>
        public bool AddNewColumns { get; set; } = true;

        /// <summary>Whether grid fields the saved layout lacks are removed.</summary>
        public bool RemoveOldColumns { get; set; } = true;

        public bool StoreAppearance { get; set; }

        public bool StoreAllOptions { get; set; }

        /// <summary>Whether area, position and visibility of fields are stored.</summary>
        public bool StoreLayout { get; set; } = true;
    }
}
