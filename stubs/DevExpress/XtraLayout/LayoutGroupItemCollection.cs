// Stand-in for DevExpress.XtraLayout.LayoutGroupItemCollection (no registry serves DevExpress):
// the items of a layout group. The stand-in groups stack their items, so items added together
// are stacked in the order of their designer Location (top to bottom, then left to right).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    public class LayoutGroupItemCollection : IEnumerable<BaseLayoutItem>
    {
        private readonly LayoutControlGroup group;
        private readonly List<BaseLayoutItem> items;

        internal LayoutGroupItemCollection(LayoutControlGroup group, List<BaseLayoutItem> items)
        {
            this.group = group;
            this.items = items;
        }

        public int Count => items.Count;

        public BaseLayoutItem this[int index] => items[index];

        public void Add(BaseLayoutItem item)
        {
            group.Insert(item, null, InsertType.Bottom);
        }

        public void AddRange(BaseLayoutItem[] newItems)
        {
            foreach (var item in newItems.OrderBy(i => i.Location.Y).ThenBy(i => i.Location.X))
            {
                Add(item);
            }
        }

        public bool Contains(BaseLayoutItem item) => items.Contains(item);

        public IEnumerator<BaseLayoutItem> GetEnumerator() => items.ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
