// Stand-in for DevExpress.XtraBars.Ribbon.RibbonBarItems (no registry serves DevExpress): the
// items a ribbon owns; a click on one raises the ribbon's ItemClick.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonBarItems : Collection<BarItem>
    {
        private readonly RibbonControl ribbon;

        public RibbonBarItems()
        {
        }

        internal RibbonBarItems(RibbonControl ribbon)
        {
            this.ribbon = ribbon;
        }

        public BarButtonItem CreateButton(string caption)
        {
            var button = new BarButtonItem { Caption = caption };
            Add(button);
            return button;
        }

        protected override void InsertItem(int index, BarItem item)
        {
            base.InsertItem(index, item);
            item.Owner = this;
            if (ribbon != null)
            {
                item.ItemClick += OnItemClick;
            }
        }

        public void AddRange(BarItem[] items)
        {
            foreach (var item in items)
            {
                Add(item);
            }
        }

        /// <summary>An item taken from the ribbon loses its links.</summary>
        protected override void RemoveItem(int index)
        {
            var item = this[index];
            item.ItemClick -= OnItemClick;
            base.RemoveItem(index);
            while (item.Links.Count > 0)
            {
                item.Links[0].Dispose();
            }
        }

        protected override void ClearItems()
        {
            foreach (var item in this)
            {
                item.ItemClick -= OnItemClick;
            }

            base.ClearItems();
        }

        private void OnItemClick(object sender, ItemClickEventArgs e)
        {
            ribbon.OnItemClick(e.Item);
        }
    }
}
