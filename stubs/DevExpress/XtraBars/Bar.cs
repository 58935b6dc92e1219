// Stand-in for DevExpress.XtraBars.Bar (no registry serves DevExpress): a toolbar, main menu or
// status bar of a bar manager, shown as a WinForms ToolStrip of its links.
using DevExpress.Utils;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraBars
{
    public class Bar
    {
        private BarDockStyle dockStyle = BarDockStyle.Top;

        public Bar()
        {
            ToolStrip = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden };
            ItemLinks = new BarItemLinkCollection(null, e => ShowLinks());
        }

        public Bar(BarManager manager)
            : this(manager, null)
        {
        }

        public Bar(BarManager manager, string name)
            : this()
        {
            BarName = name;
            Text = name;
            manager?.Bars.Add(this);
        }

        public BarManager Manager { get; internal set; }

        public string BarName { get; set; }

        public string Text
        {
            get => ToolStrip.Text;
            set => ToolStrip.Text = value;
        }

        public BarItemLinkCollection ItemLinks { get; }

        public BarDockStyle DockStyle
        {
            get => dockStyle;
            set
            {
                dockStyle = value;
                Manager?.Place(this);
            }
        }

        public BarCanDockStyle CanDockStyle { get; set; } = BarCanDockStyle.All;

        public int DockCol { get; set; }

        public int DockRow { get; set; }

        public bool Visible
        {
            // This reads ToolStrip.Visible, which WinForms reports as false while the strip or any
            // parent is not shown. So Visible can read false right after being set to true, unlike
            // DevExpress's Bar, which returns the value that was set.
            get => ToolStrip.Visible;
            set => ToolStrip.Visible = value;
        }

        public BarOptions OptionsBar { get; } = new BarOptions();

        public BarAppearances BarAppearance { get; } = new BarAppearances();

        internal ToolStrip ToolStrip { get; }

        public BarItemLink AddItem(BarItem item)
        {
            return ItemLinks.Add(item);
        }

        public void AddItems(params BarItem[] items)
        {
            ItemLinks.AddRange(items);
        }

        /// <summary>Puts the item before the given link (at the end when the link is not on this bar).</summary>
        public BarItemLink InsertItem(BarItemLink beforeLink, BarItem item)
        {
            var index = ItemLinks.Count;
            for (var i = 0; i < ItemLinks.Count; i++)
            {
                if (ItemLinks[i] == beforeLink)
                {
                    index = i;
                }
            }

            return ItemLinks.Insert(index, item);
        }

        internal void ShowLinks()
        {
            if (Manager != null && Manager.IsUpdateLocked)
            {
                return;
            }

            foreach (var old in ToolStrip.Items.Cast<ToolStripItem>().ToArray())
            {
                old.Dispose();
            }

            ToolStrip.Items.Clear();
            for (var i = 0; i < ItemLinks.Count; i++)
            {
                if (ItemLinks[i].BeginGroup && i > 0)
                {
                    ToolStrip.Items.Add(new ToolStripSeparator());
                }

                var toolItem = BarItemMenu.CreateToolStripItem(ItemLinks[i]);
                if (ItemLinks[i].Item.Alignment == BarItemLinkAlignment.Right)
                {
                    toolItem.Alignment = ToolStripItemAlignment.Right;
                }

                ToolStrip.Items.Add(toolItem);
            }
        }
    }

    public class BarOptions
    {
        public bool AllowQuickCustomization { get; set; } = true;

        public bool DisableCustomization { get; set; }

        public bool DrawBorder { get; set; } = true;

        public bool DrawDragBorder { get; set; } = true;

        public bool UseWholeRow { get; set; }

        public bool AllowCollapse { get; set; }

        public bool AllowDelete { get; set; }
    }

    public class BarAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();

        public AppearanceObject Hovered { get; } = new AppearanceObject();

        public AppearanceObject Pressed { get; } = new AppearanceObject();
    }
}
