// Stand-in for DevExpress.XtraPivotGrid.Customization.ICustomizationTreeItem (no registry serves DevExpress): a node of the field list tree.
namespace DevExpress.XtraPivotGrid.Customization
{
    public interface ICustomizationTreeItem
    {
        bool CanExpand { get; }

        bool IsExpanded { get; set; }
    }
}
