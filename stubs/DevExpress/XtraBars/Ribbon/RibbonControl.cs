// Stand-in for DevExpress.XtraBars.Ribbon.RibbonControl (no registry serves DevExpress): a
// WinForms Panel holding a TabControl, one tab a visible ribbon page, and above it the quick
// access toolbar and page header links as a ToolStrip. A click on any of its items raises the
// ribbon's ItemClick. The application button and customization menus of the original are not
// drawn, so their options are kept for the caller only; groups are not reduced when the ribbon
// narrows, so the layout calculators of its view info only answer their callers.
using System;
using System.ComponentModel;
using System.Linq;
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
        private const int SimplifiedHeight = 80;

        private readonly TabControl tabs;
        private readonly ToolStrip toolStrip;
        private bool minimized;
        private int updateLevel;
        private System.Collections.Generic.List<Action> defaultLayout = new System.Collections.Generic.List<Action>();
        private CommandLayout commandLayout = CommandLayout.Classic;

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
            // No strip shows this item, so ShowExpandCollapseButton changes nothing here;
            // DevExpress shows a button on the ribbon that toggles Minimized.
            ExpandCollapseItem = new BarButtonItem { Caption = "Minimize the ribbon" };
            ExpandCollapseItem.ItemClick += (s, e) => Minimized = !Minimized;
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

        public event CustomizationFormShowingEventHandler CustomizationFormShowing;

        /// <summary>Raised after a link of the ribbon or its status bar is drawn, to draw over it.</summary>
        public event RibbonItemCustomDrawEventHandler CustomDrawItem;

        public event EventHandler<CommandLayoutChangedEventArgs> CommandLayoutChanged;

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

        public bool AllowMinimizeRibbon { get; set; } = true;

        public bool AllowCustomization { get; set; }

        public DefaultBoolean ShowExpandCollapseButton { get; set; } = DefaultBoolean.Default;

        public BarAndDockingController Controller { get; set; }

        /// <summary>The search box item of the ribbon.</summary>
        public BarEditItem SearchEditItem { get; } = new BarEditItem { Caption = "Search" };

        /// <summary>Classic (large buttons) or simplified (one row).</summary>
        public CommandLayout CommandLayout
        {
            get => commandLayout;
            set
            {
                if (commandLayout == value)
                {
                    return;
                }

                commandLayout = value;
                // Simplified only makes the ribbon shorter here, and the groups still show large
                // buttons; DevExpress lays the commands of a simplified ribbon out in one row of
                // small items.
                Height = minimized ? MinimizedHeight : value == CommandLayout.Simplified ? SimplifiedHeight : RibbonHeight;
                CommandLayoutChanged?.Invoke(this, new CommandLayoutChangedEventArgs(value));
            }
        }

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
                // A minimized ribbon here is only made shorter, which clips the page content;
                // DevExpress instead opens a page as a drop-down when its header is clicked.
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

        /// <summary>Holds back showing the pages until EndUpdate.</summary>
        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0)
            {
                ShowPages();
            }
        }

        /// <summary>Remembers which pages, groups and links are shown, for RestoreDefaultLayout.</summary>
        public void SetCurrentLayoutAsDefault()
        {
            defaultLayout = new System.Collections.Generic.List<Action>();
            foreach (var page in Pages)
            {
                var pageVisible = page.Visible;
                defaultLayout.Add(() => page.Visible = pageVisible);
                foreach (var group in page.Groups)
                {
                    var groupVisible = group.Visible;
                    defaultLayout.Add(() => group.Visible = groupVisible);
                    foreach (BarItemLink link in group.ItemLinks)
                    {
                        var linkVisible = link.Visible;
                        defaultLayout.Add(() => link.Visible = linkVisible);
                    }
                }
            }
        }

        /// <summary>Shows the pages, groups and links as SetCurrentLayoutAsDefault found them.</summary>
        public void RestoreDefaultLayout()
        {
            foreach (var restore in defaultLayout)
            {
                restore();
            }

            ShowPages();
        }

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
            // Customize is offered whatever AllowCustomization says, unlike DevExpress, which
            // shows that entry only when the option is true.
            var customize = new BarButtonItem { Caption = "Customize the Ribbon..." };
            customize.ItemClick += (s, e) => ShowCustomizationForm();
            menu.AddItem(customize);
            // Collapse is offered even when AllowMinimizeRibbon is false; DevExpress lets the user
            // minimize the ribbon only when that option is true.
            var minimize = new BarButtonItem { Caption = Minimized ? "Expand the Ribbon" : "Collapse the Ribbon" };
            minimize.ItemClick += (s, e) => Minimized = !Minimized;
            menu.AddItem(minimize);
            // Link is always null because only a right-click on the tab control reaches this menu;
            // DevExpress also opens the menu over an item and passes that item's link.
            var e = new RibbonCustomizationMenuEventArgs(menu, null);
            ShowCustomizationMenu?.Invoke(this, e);
            if (e.ShowCustomizationMenu && menu.ItemLinks.Count > 0)
            {
                menu.ShowPopup(screenPoint);
            }
        }

        /// <summary>Raises CustomDrawItem for a link drawn in the item's bounds.</summary>
        internal void RaiseCustomDrawItem(BarItemLink link, ToolStripItem toolItem, PaintEventArgs e)
        {
            if (CustomDrawItem == null)
            {
                return;
            }

            var bounds = new System.Drawing.Rectangle(System.Drawing.Point.Empty, toolItem.Size);
            var dropDown = toolItem is ToolStripSplitButton split ? split.DropDownButtonBounds : System.Drawing.Rectangle.Empty;
            var hit = toolItem.Owner == null ? System.Drawing.Point.Empty : toolItem.Owner.PointToClient(MousePosition);
            hit = toolItem.Bounds.Contains(hit) ? new System.Drawing.Point(hit.X - toolItem.Bounds.X, hit.Y - toolItem.Bounds.Y) : System.Drawing.Point.Empty;
            var info = new RibbonItemViewInfo(link) { ViewInfo = new RibbonItemOwnerViewInfo(hit) };
            CustomDrawItem(this, new RibbonItemCustomDrawEventArgs(info, bounds, dropDown, new DevExpress.Utils.Drawing.GraphicsCache(e.Graphics), toolItem));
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
            if (updateLevel > 0)
            {
                return;
            }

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
            foreach (var old in toolStrip.Items.Cast<ToolStripItem>().ToArray())
            {
                old.Dispose();
            }

            toolStrip.Items.Clear();
            // Quick access links always go on the strip above the pages, whatever ToolbarLocation
            // says; DevExpress can place the toolbar above or below the ribbon.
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

    public class CommandLayoutChangedEventArgs : EventArgs
    {
        public CommandLayoutChangedEventArgs(CommandLayout commandLayout)
        {
            CommandLayout = commandLayout;
        }

        public CommandLayout CommandLayout { get; }
    }

    public enum CommandLayout
    {
        Classic,
        Simplified,
    }

    public delegate void RibbonItemCustomDrawEventHandler(object sender, RibbonItemCustomDrawEventArgs e);

    /// <summary>A link just drawn: its bounds (and its drop-down part's), to draw over.</summary>
    public class RibbonItemCustomDrawEventArgs : EventArgs
    {
        private readonly ToolStripItem toolItem;

        internal RibbonItemCustomDrawEventArgs(RibbonItemViewInfo info, System.Drawing.Rectangle bounds, System.Drawing.Rectangle dropDownBounds, DevExpress.Utils.Drawing.GraphicsCache cache, ToolStripItem toolItem)
        {
            RibbonItemInfo = info;
            Bounds = bounds;
            DropDownBounds = dropDownBounds;
            Cache = cache;
            this.toolItem = toolItem;
        }

        public RibbonItemViewInfo RibbonItemInfo { get; }

        public System.Drawing.Rectangle Bounds { get; }

        public System.Drawing.Rectangle DropDownBounds { get; }

        public DevExpress.Utils.Drawing.GraphicsCache Cache { get; }

        /// <summary>
        /// Nothing here reads Handled, and the link is already drawn when the event is raised;
        /// DevExpress raises the event first and skips its own painting when a handler sets
        /// Handled.
        /// </summary>
        public bool Handled { get; set; }

        /// <summary>Draws the link's caption again over what the handler drew.</summary>
        public void DrawText()
        {
            var image = toolItem.Image == null ? 0 : toolItem.Image.Width + 4;
            TextRenderer.DrawText(Cache.Graphics, toolItem.Text, toolItem.Font, new System.Drawing.Rectangle(Bounds.X + 3 + image, Bounds.Y, Bounds.Width - DropDownBounds.Width - image - 3, Bounds.Height), toolItem.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }

        /// <summary>Draws the link's image again over what the handler drew.</summary>
        public void DrawGlyph()
        {
            if (toolItem.Image != null)
            {
                Cache.Graphics.DrawImage(toolItem.Image, Bounds.X + 3, Bounds.Y + (Bounds.Height - toolItem.Image.Height) / 2);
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

        /// <summary>
        /// Nothing here reads this or ShowToolbarCustomizeItem, so the strip never gets the
        /// customize drop-down that DevExpress puts at the end of its toolbar.
        /// </summary>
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
