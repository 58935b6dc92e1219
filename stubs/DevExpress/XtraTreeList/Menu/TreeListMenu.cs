// Stand-in for the context menus of DevExpress.XtraTreeList (no registry serves DevExpress): the
// menu of a node offers expand/collapse entries, tagged with their TreeListStringId.
using DevExpress.Utils.Menu;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Localization;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList.Menu
{
    /// <summary>
    /// Only User and Node exist here; DevExpress also has a Column menu type, among others.
    /// </summary>
    public enum TreeListMenuType
    {
        User,
        Node,
    }

    public class TreeListMenu : DXPopupMenu
    {
        public TreeListMenu(TreeList treeList)
        {
            TreeList = treeList;
        }

        public TreeList TreeList { get; }
    }

    public class TreeListNodeMenu : TreeListMenu
    {
        public TreeListNodeMenu(TreeList treeList, TreeListNode node)
            : base(treeList)
        {
            Node = node;
            if (node.HasChildren)
            {
                Items.Add(new DXMenuItem(node.Expanded ? "Collapse" : "Expand", (s, e) => node.Expanded = !node.Expanded) { Tag = node.Expanded ? TreeListStringId.PopupMenuCollapseItem : TreeListStringId.PopupMenuExpandItem });
            }

            Items.Add(new DXMenuItem("Full Expand", (s, e) => treeList.ExpandAll()) { Tag = TreeListStringId.PopupMenuFullExpandItem });
            Items.Add(new DXMenuItem("Full Collapse", (s, e) => treeList.CollapseAll()) { Tag = TreeListStringId.PopupMenuFullCollapseItem });
        }

        public TreeListNode Node { get; }
    }

    public class TreeListColumnMenu : TreeListMenu
    {
        public TreeListColumnMenu(TreeList treeList, TreeListColumn column)
            : base(treeList)
        {
            Column = column;
        }

        public TreeListColumn Column { get; }
    }
}
