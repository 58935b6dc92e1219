// Stand-in for DevExpress.XtraPivotGrid.FilterDropDown.IPivotGridDropDownFilterEditOwner (no registry serves DevExpress): the header
// a filter editor belongs to.
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.FilterDropDown
{
    public interface IPivotGridDropDownFilterEditOwner
    {
        PivotFieldItem Field { get; }
    }
}
