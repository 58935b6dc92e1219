// Stand-in for DevExpress.XtraTreeList.Nodes.TreeListNode (no registry serves DevExpress): a node
// of a TreeList: one row of its data source, shown by a WinForms TreeNode.
using System.Windows.Forms;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraTreeList.Nodes
{
    public class TreeListNode
    {
        internal TreeListNode(TreeList treeList, int sourceIndex)
        {
            TreeList = treeList;
            SourceIndex = sourceIndex;
            Nodes = new TreeListNodes(this);
            TreeNode = new TreeNode { Tag = this };
        }

        public TreeList TreeList { get; }

        /// <summary>The node's id: the index of its row in the data source.</summary>
        public int Id => SourceIndex;

        public TreeListNodes Nodes { get; }

        public TreeListNode ParentNode { get; internal set; }

        public int Level => TreeNode.Level;

        public bool Selected => TreeList.Selection.Contains(this);

        public bool Expanded
        {
            get => TreeNode.IsExpanded;
            set
            {
                if (value)
                {
                    TreeNode.Expand();
                }
                else
                {
                    TreeNode.Collapse();
                }
            }
        }

        public bool HasChildren => Nodes.Count > 0;

        internal int SourceIndex { get; }

        internal TreeNode TreeNode { get; }

        /// <summary>The value of the field (or column) in the node's row.</summary>
        public object GetValue(object columnOrFieldName) => columnOrFieldName is TreeListColumn column ? TreeList.GetNodeValue(this, column) : TreeList.GetNodeValue(this, columnOrFieldName as string);

        public string GetDisplayText(object columnOrFieldName)
        {
            var column = columnOrFieldName as TreeListColumn ?? TreeList.Columns[columnOrFieldName as string];
            var value = GetValue(columnOrFieldName);
            return column == null ? value?.ToString() ?? string.Empty
                : column.ColumnEdit?.GetDisplayText(column.DisplayFormat, value) ?? column.DisplayFormat.GetDisplayText(value);
        }
    }
}
