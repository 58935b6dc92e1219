// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageGroupCollection (no registry serves
// DevExpress): the groups of a ribbon page, left to right.
using System;
using System.Collections.Generic;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageGroupCollection
    {
        private readonly List<RibbonPageGroup> groups = new List<RibbonPageGroup>();
        private readonly Action<RibbonPageGroup> added;

        internal RibbonPageGroupCollection(Action<RibbonPageGroup> added)
        {
            this.added = added;
        }

        public int Count => groups.Count;

        public RibbonPageGroup this[int index] => groups[index];

        public void Add(RibbonPageGroup group)
        {
            groups.Add(group);
            added(group);
        }

        public void AddRange(RibbonPageGroup[] groups)
        {
            foreach (var group in groups)
            {
                Add(group);
            }
        }
    }
}
