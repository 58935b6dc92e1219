// Stand-in for DevExpress.XtraBars.Ribbon.RibbonControl (no registry serves DevExpress): a
// WinForms Panel holding a TabControl, one tab a visible ribbon page, and above it the quick
// access toolbar and page header links as a ToolStrip. A click on any of its items raises the
// ribbon's ItemClick. The application button and customization menus of the original are not
// drawn, so their options are kept for the caller only; groups are not reduced when the ribbon
// narrows, so the layout calculators of its view info only answer their callers.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraBars.Ribbon.ViewInfo;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonControl : Panel, ISupportInitialize
    {
        private const int RibbonHeight = 124;
        private const int MinimizedHeight = 48;

        private readonly TabControl tabs;
        private readonly ToolStrip toolStrip;
        private RibbonViewInfo viewInfo;
        private bool minimized;

        public RibbonControl()
        {
            Height = RibbonHeight;
            tabs = new TabControl { Dock = DockStyle.Fill };
            toolStrip = new ToolStrip { Dock = DockStyle.Top, GripStyle = ToolStripGripStyle.Hidden, Visible = false };
            Controls.Add(tabs);
            Controls.Add(toolStrip);
            Pages = new RibbonPageCollection(ShowPages);
            Items = new RibbonBarItems(this);
            Toolbar = new RibbonQuickAccessToolbar(this, ShowToolStrip);
            PageHeaderItemLinks = new BarItemLinkCollection(null, e => ShowToolStrip());
            ExpandCollapseItem = new BarButtonItem { Caption = "Minimize the ribbon" };
            ExpandCollapseItem.ItemClick += (s, e) => Minimized = !Minimized;
            tabs.SelectedIndexChanged += (s, e) => SelectedPageChanged?.Invoke(this, EventArgs.Empty);
            tabs.MouseUp += (s, e) =>
            {
                if (e.Button == MouseButtons.Right)
                {
                    ShowCustomizationMenuAt(tabs.PointToScreen(e.Location));
                }
            };
        }

        public event ItemClickEventHandler ItemClick;

        public event RibbonCustomizationMenuEventHandler ShowCustomizationMenu;

        public event EventHandler SelectedPageChanged;

        public event CustomizationFormShowingEventHandler CustomizationFormShowing;

        public RibbonBarItems Items { get; }

        public RibbonBarManager Manager { get; } = new RibbonBarManager();

        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();

        public RibbonPageCollection Pages { get; }

        public RibbonStatusBar StatusBar { get; set; }

        public RibbonQuickAccessToolbar Toolbar { get; }

        /// <summary>Links shown at the right of the page headers.</summary>
        public BarItemLinkCollection PageHeaderItemLinks { get; }

        public BarItem ExpandCollapseItem { get; }

        public int MaxItemId { get; set; }

        public bool AutoSizeItems { get; set; } = true;

        public RibbonControlStyle RibbonStyle { get; set; }

        public RibbonCustomizationFormOptions OptionsCustomizationForm { get; } = new RibbonCustomizationFormOptions();

        public DefaultBoolean ShowDisplayOptionsMenuButton { get; set; } = DefaultBoolean.Default;

        public DefaultBoolean ShowApplicationButton { get; set; } = DefaultBoolean.Default;

        public bool ShowQatLocationSelector { get; set; } = true;

        public bool ShowToolbarCustomizeItem { get; set; } = true;

        public bool ShowItemCaptionsInQAT { get; set; }

        public RibbonQuickAccessToolbarLocation ToolbarLocation { get; set; } = RibbonQuickAccessToolbarLocation.Default;

        /// <summary>A minimized ribbon shows its page headers only.</summary>
        public bool Minimized
        {
            get => minimized;
            set
            {
                minimized = value;
                Height = value ? MinimizedHeight : RibbonHeight;
            }
        }

        public RibbonPage SelectedPage
        {
            get => tabs.SelectedTab == null ? null : FindPage(tabs.SelectedTab);
            set
            {
                if (value != null && tabs.TabPages.Contains(value.TabPage))
                {
                    tabs.SelectedTab = value.TabPage;
                }
            }
        }

        /// <summary>The ribbon's layout information, made by CreateViewInfo.</summary>
        public RibbonViewInfo ViewInfo => viewInfo ?? (viewInfo = CreateViewInfo());

        public void BeginInit()
        {
            SuspendLayout();
        }

        public void EndInit()
        {
            ResumeLayout(true);
        }

        /// <summary>Applies the layout of the customization form.</summary>
        public void ApplyCustomization(RibbonCustomizationModel model)
        {
            ApplyCustomizationSettings(model);
            ShowPages();
        }

        protected virtual RibbonViewInfo CreateViewInfo()
        {
            return new RibbonViewInfo(this);
        }

        protected virtual void ApplyCustomizationSettings(RibbonCustomizationModel model)
        {
        }

        /// <summary>Opens the customization form (the one a CustomizationFormShowing handler gives).</summary>
        public void ShowCustomizationForm()
        {
            var e = new CustomizationFormShowingEventArgs(new RibbonCustomizationForm(this));
            CustomizationFormShowing?.Invoke(this, e);
            using (var form = e.CustomizationForm)
            {
                form?.ShowDialog(FindForm());
            }
        }

        /// <summary>The right-click menu of the ribbon; ShowCustomizationMenu may change it.</summary>
        private void ShowCustomizationMenuAt(System.Drawing.Point screenPoint)
        {
            var menu = new PopupMenu();
            var customize = new BarButtonItem { Caption = "Customize the Ribbon..." };
            customize.ItemClick += (s, e) => ShowCustomizationForm();
            menu.AddItem(customize);
            var minimize = new BarButtonItem { Caption = Minimized ? "Expand the Ribbon" : "Collapse the Ribbon" };
            minimize.ItemClick += (s, e) => Minimized = !Minimized;
            menu.AddItem(minimize);
            var e = new RibbonCustomizationMenuEventArgs(menu, null);
            ShowCustomizationMenu?.Invoke(this, e);
            if (e.ShowCustomizationMenu && menu.ItemLinks.Count > 0)
            {
                menu.ShowPopup(screenPoint);
            }
        }

        internal void OnItemClick(BarItem item)
        {
            ItemClick?.Invoke(this, new ItemClickEventArgs(item));
        }

        private RibbonPage FindPage(TabPage tabPage)
        {
            foreach (var page in Pages)
            {
                if (page.TabPage == tabPage)
                {
                    return page;
                }
            }

            return null;
        }

        private void ShowPages()
        {
            var selected = tabs.SelectedTab;
            tabs.TabPages.Clear();
            foreach (var page in Pages)
            {
                page.VisibleChanged = ShowPages;
                if (page.Visible)
                {
                    tabs.TabPages.Add(page.TabPage);
                }
            }

            if (selected != null && tabs.TabPages.Contains(selected))
            {
                tabs.SelectedTab = selected;
            }
        }

        private void ShowToolStrip()
        {
            foreach (ToolStripItem old in toolStrip.Items)
            {
                old.Dispose();
            }

            toolStrip.Items.Clear();
            AddToolStripLinks(Toolbar.ItemLinks, ToolStripItemAlignment.Left);
            AddToolStripLinks(PageHeaderItemLinks, ToolStripItemAlignment.Right);
            toolStrip.Visible = toolStrip.Items.Count > 0;
        }

        private void AddToolStripLinks(BarItemLinkCollection links, ToolStripItemAlignment alignment)
        {
            for (var i = 0; i < links.Count; i++)
            {
                var menuItem = BarItemMenu.CreateToolStripItem(links[i], RepositoryItems);
                menuItem.Alignment = alignment;
                toolStrip.Items.Add(menuItem);
            }
        }
    }

    public delegate void RibbonCustomizationMenuEventHandler(object sender, RibbonCustomizationMenuEventArgs e);

    public class RibbonCustomizationMenuEventArgs : EventArgs
    {
        public RibbonCustomizationMenuEventArgs(PopupMenu customizationMenu, BarItemLink link)
        {
            CustomizationMenu = customizationMenu;
            Link = link;
        }

        public PopupMenu CustomizationMenu { get; }

        /// <summary>The link right-clicked (null for the page headers).</summary>
        public BarItemLink Link { get; }

        /// <summary>False keeps the menu closed.</summary>
        public bool ShowCustomizationMenu { get; set; } = true;
    }

    /// <summary>The pages, groups and items chosen in the ribbon customization form.</summary>
    public class RibbonCustomizationModel
    {
    }

    /// <summary>The quick access toolbar of a ribbon: links shown as a tool strip above the pages.</summary>
    public class RibbonQuickAccessToolbar
    {
        internal RibbonQuickAccessToolbar(RibbonControl ribbon, Action changed)
        {
            Ribbon = ribbon;
            ItemLinks = new BarItemLinkCollection(null, e =>
            {
                changed();
                LinksChanged?.Invoke(e);
            });
        }

        public event LinksChangedEventHandler LinksChanged;

        public RibbonControl Ribbon { get; }

        public BarItemLinkCollection ItemLinks { get; }

        public bool ShowCustomizeItem { get; set; } = true;
    }

    public enum RibbonControlStyle
    {
        Default,
        Office2007,
        Office2010,
        Office2013,
        OfficeUniversal,
        TabletOffice,
        Office2019,
    }
}
