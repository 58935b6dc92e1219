/*
 * Customization fields tree whose nodes come from ExtendCustomizationTreeNodeFactory, which groups
 * fields under the given dimensions and measures folder names. On the first load it expands every
 * expandable node.
 */
using System.Collections.Generic;
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendCustomizationFieldsTree : PivotCustomizationFieldsTreeBase
    {
        public ExtendCustomizationFieldsTree(
            CustomizationFormFields fields,
            PivotGridData data,
            string dimensionsFolderName,
            string measuresFolderName)
            : base(fields,
                new ExtendCustomizationTreeNodeFactory(
                    data, dimensionsFolderName, measuresFolderName))
        { }


        protected override void LoadExpandedState(
            PivotCustomizationTreeNodeRootBase oldRoot)
        {
            // A null old root means there is no earlier tree state to restore, so every node is
            // expanded. Otherwise the base restores the previous expansion.
            if (oldRoot == null)
            {
                ExpandAll();
            }
            else
            {
                base.LoadExpandedState(oldRoot);
            }
        }

        private void ExpandAll()
        {
            foreach (ICustomizationTreeItem item in (IEnumerable<PivotCustomizationTreeNodeBase>)this)
            {
                if (item.CanExpand)
                {
                    item.IsExpanded = true;
                }
            }
        }
    }
}
