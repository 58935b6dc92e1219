// Stand-in for DevExpress.XtraPivotGrid.Data.PivotFieldItem (no registry serves DevExpress): a field of a header in the grid view.
namespace DevExpress.XtraPivotGrid.Data
{
    public class PivotFieldItem : PivotFieldItemBase
    {
        public PivotFieldItem(PivotGridField field)
            : base(field)
        {
        }
    }
}
