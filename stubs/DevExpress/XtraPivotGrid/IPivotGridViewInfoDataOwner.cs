// Stand-in for DevExpress.XtraPivotGrid.IPivotGridViewInfoDataOwner (no registry serves DevExpress): gives the view data of a grid.
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid
{
    public interface IPivotGridViewInfoDataOwner
    {
        PivotGridViewInfoData DataViewInfo { get; }
    }
}
