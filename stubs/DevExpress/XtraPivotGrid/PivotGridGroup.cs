// Stand-in for DevExpress.XtraPivotGrid.PivotGridGroup (no registry serves DevExpress): a named group of fields.
namespace DevExpress.XtraPivotGrid
{
    public class PivotGridGroup
    {
        public string Caption { get; set; }

        public string Hierarchy { get; set; }

        public bool ShowNewValues { get; set; }
    }
}
