// Stand-in for DevExpress.XtraBars.PopupMenu (no registry serves DevExpress): a context menu of
// bar item links, shown as a WinForms ContextMenuStrip built from the links each time it opens.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace DevExpress.XtraBars
{
    public class PopupMenu : Component, ISupportInitialize
    {
        private static readonly ConditionalWeakTable<Control, PopupMenu> Menus = new ConditionalWeakTable<Control, PopupMenu>();

        private ContextMenuStrip strip;

        public PopupMenu()
        {
            ItemLinks = new BarItemLinkCollection();
            LinksPersistInfo = new LinksInfo(this);
        }

        public PopupMenu(IContainer container)
            : this()
        {
            container?.Add(this);
        }

        public PopupMenu(BarManager manager)
            : this()
        {
            Manager = manager;
        }

        /// <summary>Raised before the menu opens; Cancel keeps it closed.</summary>
        public event CancelEventHandler BeforePopup;

        public event EventHandler CloseUp;

        public BarManager Manager { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Stored but never read, so the menu has no caption row in this stub. DevExpress draws the
        /// menu's caption at its top when this is true.
        /// </summary>
        public bool ShowCaption { get; set; }

        public BarItemLinkCollection ItemLinks { get; }

        public LinksInfo LinksPersistInfo { get; }

        /// <summary>The control the menu was last opened for.</summary>
        public object Activator { get; private set; }

        public bool Visible => strip != null && strip.Visible;

        public BarItemLink AddItem(BarItem item)
        {
            return ItemLinks.Add(item);
        }

        public void AddItems(BarItem[] items)
        {
            ItemLinks.AddRange(items);
        }

        public void ShowPopup(Point screenPoint)
        {
            Open(null, screenPoint);
        }

        public void ShowPopup(BarManager manager, Point screenPoint)
        {
            Manager = manager ?? Manager;
            Open(null, screenPoint);
        }

        public void HidePopup()
        {
            strip?.Close();
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        internal void Open(Control activator, Point screenPoint)
        {
            Activator = activator;
            var e = new CancelEventArgs();
            BeforePopup?.Invoke(this, e);
            if (e.Cancel)
            {
                return;
            }

            strip?.Dispose();
            strip = new ContextMenuStrip();
            BarItemMenu.FillItems(strip.Items, ItemLinks);
            strip.Closed += (s, a) => CloseUp?.Invoke(this, EventArgs.Empty);
            strip.Show(screenPoint);
        }

        internal static void SetFor(Control control, PopupMenu menu)
        {
            Menus.Remove(control);
            if (menu != null)
            {
                Menus.Add(control, menu);
            }
        }

        internal static PopupMenu GetFor(Control control)
        {
            return Menus.TryGetValue(control, out var menu) ? menu : null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                strip?.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>The links as the designer writes them: each one adds a link.</summary>
        public class LinksInfo
        {
            private readonly PopupMenu menu;

            internal LinksInfo(PopupMenu menu)
            {
                this.menu = menu;
            }

            public void AddRange(LinkPersistInfo[] links)
            {
                foreach (var link in links)
                {
                    menu.AddItem(link.Item).BeginGroup = link.BeginGroup;
                }
            }
        }
    }

    /// <summary>A link as the designer writes it: the item and whether it begins a group.</summary>
    public class LinkPersistInfo
    {
        public LinkPersistInfo(BarItem item)
            : this(item, false)
        {
        }

        public LinkPersistInfo(BarItem item, bool beginGroup)
        {
            Item = item;
            BeginGroup = beginGroup;
        }

        public BarItem Item { get; }

        public bool BeginGroup { get; }
    }
}
