// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeRootBase (no registry serves DevExpress): the invisible root of the
// field list tree.
namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeRootBase : PivotCustomizationTreeNodeBase
    {
        public PivotCustomizationTreeNodeRootBase()
            : base(string.Empty, string.Empty, null)
        {
            IsExpanded = true;
        }
    }
}
