// Stand-in for DevExpress.XtraBars.BarItemLink (no registry serves DevExpress): one place where
// a bar item is shown (a ribbon group, a bar, a popup menu, the quick access toolbar).
namespace DevExpress.XtraBars
{
    public class BarItemLink
    {
        private string caption;

        internal BarItemLink(BarItem item, BarItemLinkCollection links)
        {
            Item = item;
            Links = links;
        }

        public BarItem Item { get; }

        /// <summary>The collection that holds this link.</summary>
        public BarItemLinkCollection Links { get; internal set; }

        /// <summary>The link's own caption; the item's caption unless set.</summary>
        public string Caption
        {
            get => caption ?? Item.Caption;
            set
            {
                caption = value;
                Links?.Changed();
            }
        }

        public bool BeginGroup { get; set; }

        public bool Visible { get; set; } = true;
    }

    public class BarButtonItemLink : BarItemLink
    {
        internal BarButtonItemLink(BarItem item, BarItemLinkCollection links)
            : base(item, links)
        {
        }
    }
}
