// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageGroupCollection (no registry serves
// DevExpress): the groups of a ribbon page, left to right; the page shows them again after each
// change.
using System;
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageGroupCollection : Collection<RibbonPageGroup>
    {
        private readonly RibbonPage page;
        private readonly Action changed;

        internal RibbonPageGroupCollection(RibbonPage page, Action changed)
        {
            this.page = page;
            this.changed = changed;
        }

        /// <summary>The group with that caption, or null.</summary>
        public RibbonPageGroup this[string text]
        {
            get
            {
                foreach (var group in this)
                {
                    if (group.Text == text)
                    {
                        return group;
                    }
                }

                return null;
            }
        }

        public void AddRange(RibbonPageGroup[] groups)
        {
            foreach (var group in groups)
            {
                Add(group);
            }
        }

        protected override void InsertItem(int index, RibbonPageGroup item)
        {
            base.InsertItem(index, item);
            item.Page = page;
            changed();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Page = null;
            base.RemoveItem(index);
            changed();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            changed();
        }
    }
}
