// Stand-in for DevExpress.XtraBars.BarItemLinkCollection (no registry serves DevExpress): the
// links a ribbon group, bar, popup menu or status bar shows, in order; the owner is told of each
// change and shows the links again.
using System;
using System.Collections;
using System.Collections.Generic;

namespace DevExpress.XtraBars
{
    public class BarItemLinkCollection : ReadOnlyCollectionBase, IEnumerable<BarItemLink>
    {
        private readonly Action<BarItemLink> added;
        private readonly Action<System.ComponentModel.CollectionChangeEventArgs> changed;

        public BarItemLinkCollection()
        {
        }

        internal BarItemLinkCollection(Action<BarItemLink> added, Action<System.ComponentModel.CollectionChangeEventArgs> changed = null)
        {
            this.added = added;
            this.changed = changed;
        }

        public BarItemLink this[int index] => (BarItemLink)InnerList[index];

        public BarItemLink Add(BarItem item)
        {
            return Insert(Count, item);
        }

        public BarItemLink Add(BarItem item, bool beginGroup)
        {
            var link = Insert(Count, item);
            link.BeginGroup = beginGroup;
            return link;
        }

        public BarItemLink Insert(int index, BarItem item)
        {
            // Only a BarButtonItem, or a type derived from it, gets a BarButtonItemLink. Every
            // other item gets a plain BarItemLink, whereas DevExpress gives each item kind its own
            // link class, such as a BarSubItemLink for a sub item or a BarEditItemLink for an edit
            // item.
            var link = item is BarButtonItem ? new BarButtonItemLink(item, this) : new BarItemLink(item, this);
            InnerList.Insert(index, link);
            item.Links.Add(link);
            added?.Invoke(link);
            Changed(System.ComponentModel.CollectionChangeAction.Add, link);
            return link;
        }

        public void AddRange(BarItem[] items)
        {
            foreach (var item in items)
            {
                Add(item);
            }
        }

        public void Remove(BarItemLink link)
        {
            if (link == null || !InnerList.Contains(link))
            {
                return;
            }

            InnerList.Remove(link);
            link.Item.Links.Remove(link);
            link.Links = null;
            Changed(System.ComponentModel.CollectionChangeAction.Remove, link);
        }

        /// <summary>Removes the item's link from this collection.</summary>
        public void Remove(BarItem item)
        {
            foreach (BarItemLink link in InnerList)
            {
                if (link.Item == item)
                {
                    Remove(link);
                    return;
                }
            }
        }

        public void Clear()
        {
            while (Count > 0)
            {
                Remove(this[0]);
            }
        }

        IEnumerator<BarItemLink> IEnumerable<BarItemLink>.GetEnumerator()
        {
            foreach (BarItemLink link in InnerList)
            {
                yield return link;
            }
        }

        internal void Changed()
        {
            Changed(System.ComponentModel.CollectionChangeAction.Refresh, null);
        }

        private void Changed(System.ComponentModel.CollectionChangeAction action, BarItemLink link)
        {
            changed?.Invoke(new System.ComponentModel.CollectionChangeEventArgs(action, link));
        }
    }

    /// <summary>Told of each link added to or removed from a link collection.</summary>
    public delegate void LinksChangedEventHandler(System.ComponentModel.CollectionChangeEventArgs e);
}
