// Stand-in for DevExpress.XtraTreeList.Nodes.TreeListNodes (no registry serves DevExpress): the
// child nodes of a node (or the root nodes of a TreeList).
using System.Collections;
using System.Collections.Generic;

namespace DevExpress.XtraTreeList.Nodes
{
    public class TreeListNodes : IEnumerable<TreeListNode>
    {
        private readonly List<TreeListNode> nodes = new List<TreeListNode>();

        internal TreeListNodes(TreeListNode owner)
        {
            Owner = owner;
        }

        public TreeListNode Owner { get; }

        public int Count => nodes.Count;

        public TreeListNode this[int index] => nodes[index];

        public IEnumerator<TreeListNode> GetEnumerator() => nodes.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal void AddItem(TreeListNode node)
        {
            node.ParentNode = Owner;
            nodes.Add(node);
        }

        internal void ClearItems() => nodes.Clear();

        /// <summary>Removes the nodes from the tree list (their rows stay in the data source).</summary>
        public void Clear()
        {
            foreach (var node in nodes)
            {
                node.TreeNode.Remove();
            }

            nodes.Clear();
        }
    }
}
