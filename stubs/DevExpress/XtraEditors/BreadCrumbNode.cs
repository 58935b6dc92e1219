// Stand-in for DevExpress.XtraEditors.BreadCrumbNode and BreadCrumbNodeCollection (no registry
// serves DevExpress): a step of a breadcrumb path, with its child steps.
using System;
using System.Collections.ObjectModel;
using System.Drawing;

namespace DevExpress.XtraEditors
{
    /// <summary>
    /// Builds a tree of breadcrumb steps: inserting into a node's ChildNodes sets that node as
    /// ParentNode, and FindNode compares each Value's text ordinally, searching children
    /// depth-first when deep.
    /// </summary>
    public class BreadCrumbNode
    {
        public BreadCrumbNode()
        {
            ChildNodes = new BreadCrumbNodeCollection(this);
        }

        public string Caption { get; set; }

        public object Value { get; set; }

        public Image Image { get; set; }

        public bool ShowCaption { get; set; } = true;

        public object Tag { get; set; }

        public BreadCrumbNode ParentNode { get; internal set; }

        public BreadCrumbNodeCollection ChildNodes { get; }

        public override string ToString() => Caption;
    }

    public class BreadCrumbNodeCollection : Collection<BreadCrumbNode>
    {
        private readonly BreadCrumbNode owner;

        /// <summary>
        /// Without an owner, nodes inserted here get a null ParentNode.
        /// </summary>
        public BreadCrumbNodeCollection()
        {
        }

        internal BreadCrumbNodeCollection(BreadCrumbNode owner)
        {
            this.owner = owner;
        }

        public void AddRange(BreadCrumbNodeCollection nodes)
        {
            foreach (var node in nodes)
            {
                Add(node);
            }
        }

        /// <summary>The node whose value (as text) is the value given, searched in the children too when deep.</summary>
        public BreadCrumbNode FindNode(string value, bool deep)
        {
            foreach (var node in this)
            {
                if (string.Equals(Convert.ToString(node.Value), value, StringComparison.Ordinal))
                {
                    return node;
                }

                var found = deep ? node.ChildNodes.FindNode(value, true) : null;
                if (found != null)
                {
                    return found;
                }
            }

            return null;
        }

        protected override void InsertItem(int index, BreadCrumbNode item)
        {
            item.ParentNode = owner;
            base.InsertItem(index, item);
        }
    }

    public class BreadCrumbSelectedNodeChangedEventArgs : EventArgs
    {
        public BreadCrumbSelectedNodeChangedEventArgs(BreadCrumbNode newNode)
        {
            NewNode = newNode;
        }

        public BreadCrumbNode NewNode { get; }
    }

    public delegate void BreadCrumbSelectedNodeChangedEventHandler(object sender, BreadCrumbSelectedNodeChangedEventArgs e);

    public class BreadCrumbShowUserActionMenuEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }

    public delegate void BreadCrumbShowUserActionMenuEventHandler(object sender, BreadCrumbShowUserActionMenuEventArgs e);
}
