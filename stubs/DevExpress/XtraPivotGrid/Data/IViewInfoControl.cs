// Stand-in for DevExpress.XtraPivotGrid.Data.IViewInfoControl (no registry serves DevExpress): the grid a view data belongs to.
namespace DevExpress.XtraPivotGrid.Data
{
    public interface IViewInfoControl
    {
        PivotGridControl PivotGrid { get; }
    }
}
