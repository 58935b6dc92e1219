// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageCollection (no registry serves DevExpress):
// the pages of a ribbon, each a tab; the ribbon shows them again after each change.
using System;
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageCollection : Collection<RibbonPage>
    {
        private readonly Action changed;

        internal RibbonPageCollection(Action changed)
        {
            this.changed = changed;
        }

        public RibbonPage GetPageByName(string name)
        {
            foreach (var page in this)
            {
                if (page.Name == name)
                {
                    return page;
                }
            }

            return null;
        }

        protected override void InsertItem(int index, RibbonPage item)
        {
            base.InsertItem(index, item);
            changed();
        }

        protected override void RemoveItem(int index)
        {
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
