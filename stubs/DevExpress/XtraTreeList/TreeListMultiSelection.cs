// Stand-in for DevExpress.XtraTreeList.TreeListMultiSelection (no registry serves DevExpress): the
// selected nodes of a TreeList; between BeginSelect and EndSelect SelectionChanged waits.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList
{
    public class TreeListMultiSelection : IEnumerable<TreeListNode>
    {
        private readonly List<TreeListNode> nodes = new List<TreeListNode>();
        private readonly TreeList treeList;

        internal TreeListMultiSelection(TreeList treeList)
        {
            this.treeList = treeList;
        }

        public int Count => nodes.Count;

        public TreeListNode this[int index] => nodes[index];

        public bool Contains(TreeListNode node) => nodes.Contains(node);

        public void BeginSelect() => treeList.BeginSelect();

        public void EndSelect() => treeList.EndSelect();

        public IEnumerator<TreeListNode> GetEnumerator() => nodes.ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>
        /// Internal here, unlike DevExpress's public Add, Remove and Clear; outside code selects
        /// through TreeList.SelectNode and ClearSelection.
        /// </summary>
        internal void AddItem(TreeListNode node) => nodes.Add(node);

        internal bool Remove(TreeListNode node) => nodes.Remove(node);

        internal void ClearItems() => nodes.Clear();
    }
}
