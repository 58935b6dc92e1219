// Stand-in for DevExpress.XtraNavBar.NavBarControl (no registry serves DevExpress): an
// Outlook-style navigation pane on a WinForms Panel. The active group's links are listed in an
// owner-drawn ListBox (CustomDrawLink may restyle a link); a button for each group below it
// makes that group active. A click on a link raises its item's LinkClicked.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraNavBar.ViewInfo;

namespace DevExpress.XtraNavBar
{
    public class NavBarControl : Panel, ISupportInitialize
    {
        private const int LinkHeight = 24;

        private readonly ListBox links;
        private readonly FlowLayoutPanel groupButtons;
        private NavBarGroup activeGroup;
        private int updateLevel;

        public NavBarControl()
        {
            links = new ListBox { Dock = DockStyle.Fill, DrawMode = DrawMode.OwnerDrawFixed, ItemHeight = LinkHeight, IntegralHeight = false, BorderStyle = BorderStyle.None };
            groupButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, FlowDirection = FlowDirection.TopDown, WrapContents = false };
            Controls.Add(links);
            Controls.Add(groupButtons);
            Groups = new NavGroupCollection(this);
            Items = new NavItemCollection(this);
            links.DrawItem += OnDrawLink;
            links.MouseClick += (s, e) => CalcHitInfo(PointToClient(links.PointToScreen(e.Location))).Link?.PerformClick();
            links.MouseUp += (s, e) => OnMouseUp(new MouseEventArgs(e.Button, e.Clicks, e.X + links.Left, e.Y + links.Top, e.Delta));
        }

        public event NavBarGroupEventHandler ActiveGroupChanged;

        public event CustomDrawNavBarElementEventHandler CustomDrawLink;

        public event EventHandler NavDragDrop;

        public NavGroupCollection Groups { get; }

        public NavItemCollection Items { get; }

        public NavBarGroup ActiveGroup
        {
            get => activeGroup;
            set
            {
                if (activeGroup == value)
                {
                    return;
                }

                activeGroup = value;
                ShowLinks();
                ActiveGroupChanged?.Invoke(this, new NavBarGroupEventArgs(value));
            }
        }

        /// <summary>
        /// Groups past this limit get no button here and can't be made active from the pane;
        /// DevExpress shows them as small buttons in the overflow panel.
        /// </summary>
        public int NavigationPaneMaxVisibleGroups { get; set; } = -1;

        /// <summary>
        /// These options are only stored; the stub draws no expand button, overflow panel or
        /// splitter, and its width doesn't follow ExpandedWidth.
        /// </summary>
        public NavPaneOptions OptionsNavPane { get; } = new NavPaneOptions();

        /// <summary>
        /// PaintStyleKind, StoreDefaultPaintStyleName and View change nothing in the stub, which
        /// draws the same list for every kind; in DevExpress the kind picks the view (explorer bar,
        /// side bar or navigation pane).
        /// </summary>
        public NavBarViewKind PaintStyleKind { get; set; }

        public bool StoreDefaultPaintStyleName { get; set; }

        /// <summary>
        /// The stub has no drag support and never raises NavDragDrop; DevExpress lets links be
        /// dragged between groups as these flags allow.
        /// </summary>
        public NavBarDragDrop DragDropFlags { get; set; } = NavBarDragDrop.Default;

        /// <summary>The view that draws the pane; the stand-in draws its list itself.</summary>
        public object View { get; set; }

        /// <summary>
        /// This does nothing here, and only EndInit rebuilds the buttons; DevExpress holds back its
        /// layout from BeginInit until EndInit.
        /// </summary>
        public void BeginInit()
        {
        }

        public void EndInit()
        {
            ShowGroups();
        }

        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0)
            {
                ShowGroups();
            }
        }

        /// <summary>The link under a point of the control.</summary>
        public NavBarHitInfo CalcHitInfo(Point point)
        {
            var local = links.PointToClient(PointToScreen(point));
            var index = links.ClientRectangle.Contains(local) ? links.IndexFromPoint(local) : ListBox.NoMatches;
            return new NavBarHitInfo(index == ListBox.NoMatches ? null : links.Items[index] as NavBarItemLink);
        }

        public override void Refresh()
        {
            links.Invalidate();
            base.Refresh();
        }

        internal void ShowGroups()
        {
            if (updateLevel > 0)
            {
                return;
            }

            foreach (var old in groupButtons.Controls.Cast<Control>().ToArray())
            {
                old.Dispose();
            }

            groupButtons.Controls.Clear();
            var shown = NavigationPaneMaxVisibleGroups < 0 ? Groups.Count : Math.Min(Groups.Count, NavigationPaneMaxVisibleGroups);
            foreach (var group in Groups.Take(shown))
            {
                var button = new Button { Text = group.Caption, Image = group.ImageOptions.SmallImage, TextImageRelation = TextImageRelation.ImageBeforeText, FlatStyle = FlatStyle.Flat, Width = Math.Max(100, Width - 6), Height = 28, TextAlign = ContentAlignment.MiddleLeft };
                var current = group;
                button.Click += (s, e) => ActiveGroup = current;
                groupButtons.Controls.Add(button);
            }

            if (activeGroup != null && !Groups.Contains(activeGroup))
            {
                activeGroup = null;
            }

            ShowLinks();
        }

        internal void ShowLinks()
        {
            if (updateLevel > 0)
            {
                return;
            }

            links.BeginUpdate();
            links.Items.Clear();
            if (activeGroup != null)
            {
                foreach (var link in activeGroup.ItemLinks)
                {
                    links.Items.Add(link);
                }
            }

            links.EndUpdate();
        }

        private void OnDrawLink(object sender, DrawItemEventArgs e)
        {
            if (e.Index < 0)
            {
                return;
            }

            var link = (NavBarItemLink)links.Items[e.Index];
            var args = new NavLinkInfoArgs(link, e.Graphics, e.Bounds)
            {
                State = (e.State & DrawItemState.Selected) != 0 ? ObjectState.Pressed : ObjectState.Normal,
            };
            // The handler can change args.State, which then sets the highlight, but Handled is
            // never read, so the default drawing always follows; in DevExpress, setting Handled to
            // true skips it.
            CustomDrawLink?.Invoke(this, new CustomDrawNavBarElementEventArgs(args));
            var selected = args.State == ObjectState.Selected || args.State == ObjectState.Pressed;
            e.Graphics.FillRectangle(selected ? SystemBrushes.Highlight : SystemBrushes.Window, e.Bounds);
            var x = e.Bounds.X + 4;
            var image = link.Item.ImageOptions.SmallImage;
            if (image != null)
            {
                e.Graphics.DrawImage(image, new Rectangle(x, e.Bounds.Y + (e.Bounds.Height - 16) / 2, 16, 16));
                x += 20;
            }

            TextRenderer.DrawText(e.Graphics, link.Item.Caption, Font, new Rectangle(x, e.Bounds.Y, e.Bounds.Right - x, e.Bounds.Height), selected ? SystemColors.HighlightText : SystemColors.WindowText, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }
    }

    public class NavPaneOptions
    {
        public int ExpandedWidth { get; set; }

        public GroupImageShowMode GroupImageShowMode { get; set; }

        public bool ShowExpandButton { get; set; } = true;

        public bool ShowOverflowButton { get; set; } = true;

        public bool ShowOverflowPanel { get; set; } = true;

        public bool ShowSplitter { get; set; } = true;
    }

    public class NavBarGroup
    {
        internal NavBarGroup(NavBarControl navBar)
        {
            NavBar = navBar;
            ItemLinks = new NavLinkCollection(this);
        }

        public NavBarControl NavBar { get; }

        public string Caption { get; set; }

        public NavBarImageOptions ImageOptions { get; } = new NavBarImageOptions();

        public NavLinkCollection ItemLinks { get; }
    }

    public class NavBarImageOptions
    {
        public Image SmallImage { get; set; }

        public Image LargeImage { get; set; }
    }

    public class NavBarItem : Component
    {
        public event NavBarLinkEventHandler LinkClicked;

        public string Caption { get; set; }

        /// <summary>
        /// Hint, AllowHtmlString and LargeImage are only stored; the stub shows no hint tooltip,
        /// draws the caption as plain text with any HTML tags left in, and uses only the small
        /// image.
        /// </summary>
        public string Hint { get; set; }

        public DefaultBoolean AllowHtmlString { get; set; }

        public NavBarImageOptions ImageOptions { get; } = new NavBarImageOptions();

        public List<NavBarItemLink> Links { get; } = new List<NavBarItemLink>();

        /// <summary>The nav bar that shows this item.</summary>
        public NavBarControl NavBar { get; internal set; }

        /// <summary>Shows the item's caption again on its nav bar.</summary>
        public void UpdateNavigationClientItems()
        {
            NavBar?.Refresh();
        }

        internal void RaiseLinkClicked(NavBarItemLink link)
        {
            LinkClicked?.Invoke(this, new NavBarLinkEventArgs(link));
        }
    }

    public class NavBarItemLink
    {
        internal NavBarItemLink(NavBarItem item, NavBarGroup group)
        {
            Item = item;
            Group = group;
        }

        public NavBarItem Item { get; }

        public NavBarGroup Group { get; }

        public void PerformClick()
        {
            Item.RaiseLinkClicked(this);
        }

        public override string ToString()
        {
            return Item.Caption;
        }
    }

    /// <summary>The links of a group; adding one also adds its item to the nav bar.</summary>
    public class NavLinkCollection : Collection<NavBarItemLink>
    {
        internal NavLinkCollection(NavBarGroup group)
        {
            Group = group;
        }

        public event CollectionChangeEventHandler CollectionChanged;

        public NavBarGroup Group { get; }

        public NavBarItemLink Add(NavBarItem item)
        {
            var link = new NavBarItemLink(item, Group);
            Add(link);
            return link;
        }

        protected override void InsertItem(int index, NavBarItemLink item)
        {
            base.InsertItem(index, item);
            item.Item.Links.Add(item);
            if (!Group.NavBar.Items.Contains(item.Item))
            {
                Group.NavBar.Items.Add(item.Item);
            }

            Changed(CollectionChangeAction.Add, item);
        }

        protected override void RemoveItem(int index)
        {
            var link = this[index];
            base.RemoveItem(index);
            link.Item.Links.Remove(link);
            Changed(CollectionChangeAction.Remove, link);
        }

        private void Changed(CollectionChangeAction action, NavBarItemLink link)
        {
            if (Group.NavBar.ActiveGroup == Group)
            {
                Group.NavBar.ShowLinks();
            }

            CollectionChanged?.Invoke(this, new CollectionChangeEventArgs(action, link));
        }
    }

    public class NavGroupCollection : Collection<NavBarGroup>
    {
        private readonly NavBarControl navBar;

        internal NavGroupCollection(NavBarControl navBar)
        {
            this.navBar = navBar;
        }

        public NavBarGroup Add()
        {
            var group = new NavBarGroup(navBar);
            Add(group);
            return group;
        }

        protected override void InsertItem(int index, NavBarGroup item)
        {
            base.InsertItem(index, item);
            navBar.ShowGroups();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            navBar.ShowGroups();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            navBar.ShowGroups();
        }
    }

    public class NavItemCollection : Collection<NavBarItem>
    {
        private readonly NavBarControl navBar;

        internal NavItemCollection(NavBarControl navBar)
        {
            this.navBar = navBar;
        }

        protected override void InsertItem(int index, NavBarItem item)
        {
            base.InsertItem(index, item);
            item.NavBar = navBar;
        }
    }

    public class NavBarHitInfo
    {
        internal NavBarHitInfo(NavBarItemLink link)
        {
            Link = link;
        }

        public bool InLink => Link != null;

        public NavBarItemLink Link { get; }
    }

    public delegate void NavBarGroupEventHandler(object sender, NavBarGroupEventArgs e);

    public class NavBarGroupEventArgs : EventArgs
    {
        public NavBarGroupEventArgs(NavBarGroup group)
        {
            Group = group;
        }

        public NavBarGroup Group { get; }
    }

    public delegate void NavBarLinkEventHandler(object sender, NavBarLinkEventArgs e);

    public class NavBarLinkEventArgs : EventArgs
    {
        public NavBarLinkEventArgs(NavBarItemLink link)
        {
            Link = link;
        }

        public NavBarItemLink Link { get; }
    }

    public delegate void CustomDrawNavBarElementEventHandler(object sender, CustomDrawNavBarElementEventArgs e);

    public class CustomDrawNavBarElementEventArgs : EventArgs
    {
        public CustomDrawNavBarElementEventArgs(ObjectInfoArgs objectInfo)
        {
            ObjectInfo = objectInfo;
        }

        public ObjectInfoArgs ObjectInfo { get; }

        public bool Handled { get; set; }
    }

    public enum NavBarViewKind
    {
        Default,
        ExplorerBar,
        SideBar,
        NavigationPane,
    }

    public enum GroupImageShowMode
    {
        Always,
        InCollapsedState,
    }

    [Flags]
    public enum NavBarDragDrop
    {
        None = 0,
        Default = 1,
        AllowDrag = 2,
        AllowDrop = 4,
        AllowOuterDrop = 8,
    }
}
