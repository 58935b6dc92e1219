// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationFieldsTreeBase (no registry serves DevExpress): the field list tree: Build
// puts each field's node (factory CreateNode) under its folder (factory GetDimensionName) and
// then restores the expanded state through LoadExpandedState; enumerating gives every node.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraPivotGrid.Customization
{
    /// <summary>
    /// Build makes a new root, puts each field's node under it or, when grouped and the factory
    /// names a dimension, under one folder per name; on a rebuild, nodes are expanded only if a
    /// same-named node was expanded under the old root.
    /// </summary>
    public class PivotCustomizationFieldsTreeBase : IEnumerable<PivotCustomizationTreeNodeBase>
    {
        public PivotCustomizationFieldsTreeBase(CustomizationFormFields fields, PivotCustomizationTreeNodeFactory factory)
        {
            Fields = fields;
            Factory = factory;
        }

        public CustomizationFormFields Fields { get; }

        public PivotCustomizationTreeNodeFactory Factory { get; }

        public PivotCustomizationTreeNodeRootBase Root { get; private set; }

        public void Build(bool grouped)
        {
            var oldRoot = Root;
            var root = new PivotCustomizationTreeNodeRootBase();
            foreach (var field in Fields)
            {
                var parent = (PivotCustomizationTreeNodeBase)root;
                if (grouped)
                {
                    var name = Factory.GetDimensionName(field);
                    if (!string.IsNullOrEmpty(name))
                    {
                        parent = root.Children.FirstOrDefault(n => n.Name == name && n is PivotCustomizationTreeNodeDimensionBase);
                        if (parent == null)
                        {
                            parent = Factory.CreateDimensionNode(name);
                            root.Add(parent);
                        }
                    }
                }

                parent.Add(Factory.CreateNode(field));
            }

            Root = root;
            LoadExpandedState(oldRoot);
        }

        public IEnumerator<PivotCustomizationTreeNodeBase> GetEnumerator()
        {
            return (Root == null ? Enumerable.Empty<PivotCustomizationTreeNodeBase>() : Root.Descendants()).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>Expands the nodes that were expanded under the previous root.</summary>
        protected virtual void LoadExpandedState(PivotCustomizationTreeNodeRootBase oldRoot)
        {
            if (oldRoot == null)
            {
                return;
            }

            var expanded = new HashSet<string>(oldRoot.Descendants().Where(n => n.IsExpanded).Select(n => n.Name));
            foreach (var node in this)
            {
                node.IsExpanded = expanded.Contains(node.Name);
            }
        }
    }
}
