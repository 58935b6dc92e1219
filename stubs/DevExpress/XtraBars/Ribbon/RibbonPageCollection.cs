// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageCollection (no registry serves DevExpress):
// the pages of a ribbon, each a tab.
using System;
using System.Collections.Generic;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageCollection
    {
        private readonly List<RibbonPage> pages = new List<RibbonPage>();
        private readonly Action<RibbonPage> added;

        internal RibbonPageCollection(Action<RibbonPage> added)
        {
            this.added = added;
        }

        public int Count => pages.Count;

        public RibbonPage this[int index] => pages[index];

        public void Add(RibbonPage page)
        {
            pages.Add(page);
            added(page);
        }
    }
}
