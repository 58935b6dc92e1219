// Stand-in for DevExpress.XtraPivotGrid.Customization.ViewInfo.IVisualCustomizationTreeItem (no registry serves DevExpress): what a painter reads
// from a field list node.
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization.ViewInfo
{
    public interface IVisualCustomizationTreeItem
    {
        string Caption { get; }

        /// <summary>The field of a field node; null for a folder.</summary>
        PivotFieldItemBase Field { get; }

        int Level { get; }
    }
}
