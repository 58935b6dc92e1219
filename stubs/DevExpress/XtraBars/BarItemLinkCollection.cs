// Stand-in for DevExpress.XtraBars.BarItemLinkCollection (no registry serves DevExpress): the
// items a ribbon group or status bar shows, in order; the owner is told of each one added.
using System;
using System.Collections.Generic;

namespace DevExpress.XtraBars
{
    public class BarItemLinkCollection
    {
        private readonly List<BarItem> items = new List<BarItem>();
        private readonly Action<BarItem> added;

        internal BarItemLinkCollection(Action<BarItem> added)
        {
            this.added = added;
        }

        public int Count => items.Count;

        public BarItem this[int index] => items[index];

        public void Add(BarItem item)
        {
            items.Add(item);
            added(item);
        }

        public void AddRange(BarItem[] items)
        {
            foreach (var item in items)
            {
                Add(item);
            }
        }
    }
}
