// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeBase (no registry serves DevExpress): a node of the field list tree:
// a folder or a field.
using System.Collections.Generic;
using DevExpress.XtraPivotGrid.Customization.ViewInfo;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeBase : ICustomizationTreeItem, IVisualCustomizationTreeItem
    {
        public PivotCustomizationTreeNodeBase(string name, string caption, PivotFieldItemBase field)
        {
            Name = name;
            Caption = caption;
            Field = field;
        }

        public string Name { get; }

        public string Caption { get; }

        public PivotFieldItemBase Field { get; }

        public PivotCustomizationTreeNodeBase Parent { get; private set; }

        public List<PivotCustomizationTreeNodeBase> Children { get; } = new List<PivotCustomizationTreeNodeBase>();

        /// <summary>The depth below the root's children (0 for a top folder).</summary>
        public int Level => Parent == null || Parent.Parent == null ? 0 : Parent.Level + 1;

        public virtual bool CanExpand => Children.Count > 0;

        public bool IsExpanded { get; set; }

        public void Add(PivotCustomizationTreeNodeBase child)
        {
            child.Parent = this;
            Children.Add(child);
        }

        public IEnumerable<PivotCustomizationTreeNodeBase> Descendants()
        {
            foreach (var child in Children)
            {
                yield return child;
                foreach (var node in child.Descendants())
                {
                    yield return node;
                }
            }
        }
    }
}
