// Stand-in for DevExpress.XtraBars.BarItemLink (no registry serves DevExpress): one place where
// a bar item is shown (a ribbon group, a bar, a popup menu, the quick access toolbar).
namespace DevExpress.XtraBars
{
    public class BarItemLink : System.IDisposable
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

        /// <summary>The width of the link's editor (0: its own).</summary>
        public int Width { get; set; }

        public bool Visible { get; set; } = true;

        /// <summary>The item is a checked check item or a pressed button.</summary>
        public bool IsChecked => Item is BarCheckItem check ? check.Checked : Item is BarButtonItem button && button.Down;

        /// <summary>Removes the link from its collection.</summary>
        public void Dispose()
        {
            Links?.Remove(this);
        }
    }

    public class BarButtonItemLink : BarItemLink
    {
        internal BarButtonItemLink(BarItem item, BarItemLinkCollection links)
            : base(item, links)
        {
        }

        /// <summary>The link shows a drop-down part that can be pressed.</summary>
        public bool CanPressDropDownButton => Item is BarButtonItem button && button.DropDownEnabled
            && (button.ButtonStyle == BarButtonStyle.DropDown || button.ButtonStyle == BarButtonStyle.CheckDropDown);
    }
}
