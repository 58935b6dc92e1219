// Stand-in for DevExpress.XtraBars.Navigation.OfficeNavigationBar (no registry serves
// DevExpress): a WinForms ToolStrip with one button for each group of its navigation client (a
// nav bar); a click makes that group active. With ShowPeekFormOnItemHover, hovering a button asks
// QueryPeekFormContent for a control and shows it in a drop-down. A right click shows the menu of
// groups, which PopupMenuShowing may change.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils.Menu;
using DevExpress.XtraNavBar;

namespace DevExpress.XtraBars.Navigation
{
    public class OfficeNavigationBar : ToolStrip, ISupportInitialize
    {
        private readonly Timer peekTimer = new Timer();
        private NavBarControl client;
        private ToolStripDropDown peekForm;
        private ToolStripButton hovered;

        public OfficeNavigationBar()
        {
            GripStyle = ToolStripGripStyle.Hidden;
            peekTimer.Tick += (s, e) =>
            {
                peekTimer.Stop();
                ShowPeekForm(hovered);
            };
        }

        public event NavigationBarPopupMenuShowingEventHandler PopupMenuShowing;

        public event QueryPeekFormContentEventHandler QueryPeekFormContent;

        /// <summary>
        /// Stored but never read, so no customization button is shown, whatever the value.
        /// DevExpress shows a button to customize the bar's items unless this hides it.
        /// </summary>
        public CustomizationButtonVisibility CustomizationButtonVisibility { get; set; }

        public OfficeNavigationBarViewMode ViewMode { get; set; }

        public int PeekFormShowDelay { get; set; } = 500;

        public bool AllowItemSelection { get; set; }

        public bool ShowPeekFormOnItemHover { get; set; }

        public Size PeekFormSize { get; set; }

        /// <summary>The nav bar whose groups the buttons stand for.</summary>
        public object NavigationClient
        {
            get => client;
            set
            {
                // Only a NavBarControl is taken here; any other client becomes null and leaves the
                // bar without buttons. DevExpress accepts any navigation bar client.
                client = value as NavBarControl;
                ShowItems();
            }
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            ShowItems();
        }

        /// <summary>The items that do not fit and stand in the overflow menu.</summary>
        public List<NavigationBarItem> GetHiddenItems()
        {
            return Items.OfType<ToolStripItem>().Where(i => i.IsOnOverflow).Select(i => i.Tag).OfType<NavigationBarItem>().ToList();
        }

        public void HidePeekForm()
        {
            peekForm?.Close();
        }

        protected override void OnMouseUp(MouseEventArgs mea)
        {
            base.OnMouseUp(mea);
            if (mea.Button != MouseButtons.Right || client == null)
            {
                return;
            }

            var menu = new DXPopupMenu();
            foreach (var group in client.Groups)
            {
                var current = group;
                menu.Items.Add(new NavigationMenuItem(group.Caption, (s, e) => client.ActiveGroup = current));
            }

            var showing = new NavigationBarPopupMenuShowingEventArgs(menu);
            PopupMenuShowing?.Invoke(this, showing);
            if (!showing.Cancel && menu.Items.Count > 0)
            {
                menu.ToContextMenuStrip().Show(this, mea.Location);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                peekTimer.Dispose();
                peekForm?.Dispose();
            }

            base.Dispose(disposing);
        }

        private void ShowItems()
        {
            Items.Clear();
            if (client == null)
            {
                return;
            }

            foreach (var group in client.Groups)
            {
                var current = group;
                // Checked is set only when the buttons are built. A later change of the client's
                // ActiveGroup, including one made by clicking a button, moves no check until
                // ShowItems runs again.
                var button = new ToolStripButton(group.Caption, group.ImageOptions.SmallImage)
                {
                    DisplayStyle = ViewMode == OfficeNavigationBarViewMode.Image ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.ImageAndText,
                    Checked = AllowItemSelection && client.ActiveGroup == group,
                    Tag = new NavigationBarItem { Text = group.Caption, Selecting = () => client.ActiveGroup = current },
                };
                button.Click += (s, e) => client.ActiveGroup = current;
                button.MouseEnter += (s, e) =>
                {
                    hovered = button;
                    if (ShowPeekFormOnItemHover)
                    {
                        peekTimer.Interval = Math.Max(1, PeekFormShowDelay);
                        peekTimer.Start();
                    }
                };
                button.MouseLeave += (s, e) => peekTimer.Stop();
                Items.Add(button);
            }
        }

        private void ShowPeekForm(ToolStripButton button)
        {
            if (button == null || button.IsDisposed)
            {
                return;
            }

            var e = new QueryPeekFormContentEventArgs((NavigationBarItem)button.Tag);
            QueryPeekFormContent?.Invoke(this, e);
            if (e.Control == null)
            {
                return;
            }

            peekForm?.Dispose();
            if (!PeekFormSize.IsEmpty)
            {
                e.Control.Size = PeekFormSize;
            }

            peekForm = new ToolStripDropDown { Padding = Padding.Empty };
            peekForm.Items.Add(new ToolStripControlHost(e.Control) { AutoSize = false, Size = e.Control.Size, Padding = Padding.Empty });
            peekForm.Show(this, new Point(button.Bounds.Left, -e.Control.Height));
        }

        /// <summary>A menu entry that selects a group.</summary>
        public class NavigationMenuItem : DXMenuItem
        {
            public NavigationMenuItem(string caption, EventHandler click)
                : base(caption, click)
            {
            }
        }
    }

    public class NavigationBarItem
    {
        internal System.Action Selecting { get; set; }

        public string Text { get; set; }

        /// <summary>Makes the item's group the active one.</summary>
        public void Select()
        {
            Selecting?.Invoke();
        }
    }

    /// <summary>Turns the peek form of a navigation bar on and off.</summary>
    public class NavigationBarPeekFormHelper
    {
        private readonly OfficeNavigationBar bar;

        public NavigationBarPeekFormHelper(OfficeNavigationBar bar)
        {
            this.bar = bar;
        }

        public void SetPeekFormBehavior(bool enabled)
        {
            bar.ShowPeekFormOnItemHover = enabled;
            if (!enabled)
            {
                bar.HidePeekForm();
            }
        }
    }

    public delegate void NavigationBarPopupMenuShowingEventHandler(object sender, NavigationBarPopupMenuShowingEventArgs e);

    public class NavigationBarPopupMenuShowingEventArgs : CancelEventArgs
    {
        public NavigationBarPopupMenuShowingEventArgs(DXPopupMenu menu)
        {
            Menu = menu;
        }

        public DXPopupMenu Menu { get; }
    }

    public delegate void QueryPeekFormContentEventHandler(object sender, QueryPeekFormContentEventArgs e);

    public class QueryPeekFormContentEventArgs : EventArgs
    {
        public QueryPeekFormContentEventArgs(NavigationBarItem item)
        {
            Item = item;
        }

        public NavigationBarItem Item { get; }

        public Control Control { get; set; }
    }

    public enum CustomizationButtonVisibility
    {
        Auto,
        AlwaysVisible,
        AlwaysHidden,
    }

    public enum OfficeNavigationBarViewMode
    {
        Default,
        Text,
        Image,
        ImageAndText,
    }
}
