// Stand-in for DevExpress.XtraBars.BarManager (no registry serves DevExpress): the bars and items
// of a form or control. Each bar is a WinForms ToolStrip docked into the bar dock control of its
// side (or the form itself); a popup menu set for a control opens on its right click.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraBars
{
    public class BarManager : Component, ISupportInitialize
    {
        private Control form;
        private int updateLevel;

        public BarManager()
        {
            Items = new BarManagerItems(this);
            Bars = new Bars(this);
        }

        public BarManager(IContainer container)
            : this()
        {
            container?.Add(this);
        }

        public event ItemClickEventHandler ItemClick;

        public BarManagerItems Items { get; }

        public Bars Bars { get; }

        public Collection<BarDockControl> DockControls { get; } = new Collection<BarDockControl>();

        /// <summary>
        /// Typed object here, while the DevExpress property is typed DockManager.
        /// </summary>
        public object DockManager { get; set; }

        public BarAndDockingController Controller { get; set; }

        public object Images { get; set; }

        public int MaxItemId { get; set; }

        public Bar MainMenu { get; set; }

        public Bar StatusBar { get; set; }

        /// <summary>
        /// Nothing in this file reads AllowCustomization, AllowQuickCustomization,
        /// AllowMoveBarOnToolbar, AllowShowToolbarsPopup or ShowCloseButton. In DevExpress these
        /// flags turn customization, bar moving, the toolbars popup and the close button on or off.
        /// </summary>
        public bool AllowCustomization { get; set; } = true;

        public bool AllowQuickCustomization { get; set; } = true;

        public bool AllowMoveBarOnToolbar { get; set; } = true;

        public bool AllowShowToolbarsPopup { get; set; } = true;

        public bool ShowCloseButton { get; set; }

        public bool IsUpdateLocked => updateLevel > 0;

        /// <summary>The control the bars are docked into.</summary>
        public Control Form
        {
            get => form;
            set
            {
                form = value;
                foreach (var bar in Bars)
                {
                    Place(bar);
                }
            }
        }

        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0)
            {
                foreach (var bar in Bars)
                {
                    bar.ShowLinks();
                }
            }
        }

        public void BeginInit()
        {
            BeginUpdate();
        }

        public void EndInit()
        {
            EndUpdate();
        }

        public void ForceInitialize()
        {
            foreach (var bar in Bars)
            {
                bar.ShowLinks();
            }
        }

        /// <summary>Opens the menu on a right click on the control (a null menu removes it).</summary>
        public void SetPopupContextMenu(Control control, PopupMenu menu)
        {
            control.MouseUp -= OnControlMouseUp;
            PopupMenu.SetFor(control, menu);
            if (menu != null)
            {
                control.MouseUp += OnControlMouseUp;
            }
        }

        internal void OnItemClick(BarItem item)
        {
            ItemClick?.Invoke(this, new ItemClickEventArgs(item));
        }

        /// <summary>Docks the bar's tool strip into the dock control of its side, or the form.</summary>
        internal void Place(Bar bar)
        {
            if (form == null)
            {
                return;
            }

            // A bar whose DockStyle is None or Standalone is docked at the top here, whereas
            // DevExpress floats a None bar and puts a Standalone bar into its standalone dock
            // control.
            var dock = bar.DockStyle == BarDockStyle.Bottom ? DockStyle.Bottom
                : bar.DockStyle == BarDockStyle.Left ? DockStyle.Left
                : bar.DockStyle == BarDockStyle.Right ? DockStyle.Right
                : DockStyle.Top;
            Control host = form;
            foreach (var dockControl in DockControls)
            {
                if (dockControl.Dock == dock)
                {
                    host = dockControl;
                    dockControl.AutoSize = true;
                }
            }

            bar.ToolStrip.Dock = host == form ? dock : DockStyle.Fill;
            if (bar.ToolStrip.Parent != host)
            {
                host.Controls.Add(bar.ToolStrip);
            }
        }

        private static void OnControlMouseUp(object sender, MouseEventArgs e)
        {
            var control = (Control)sender;
            if (e.Button == MouseButtons.Right)
            {
                PopupMenu.GetFor(control)?.Open(control, control.PointToScreen(e.Location));
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (var bar in Bars)
                {
                    bar.ToolStrip.Dispose();
                }
            }

            base.Dispose(disposing);
        }
    }

    /// <summary>The items of a bar manager; a click on one raises the manager's ItemClick.</summary>
    public class BarManagerItems : Collection<BarItem>
    {
        private readonly BarManager manager;

        internal BarManagerItems(BarManager manager)
        {
            this.manager = manager;
        }

        /// <summary>The item of that name, or null.</summary>
        public BarItem this[string name]
        {
            get
            {
                foreach (var item in this)
                {
                    if (item.Name == name)
                    {
                        return item;
                    }
                }

                return null;
            }
        }

        public BarButtonItem CreateButton(string caption)
        {
            var button = new BarButtonItem { Caption = caption };
            Add(button);
            return button;
        }

        public void AddRange(BarItem[] items)
        {
            foreach (var item in items)
            {
                Add(item);
            }
        }

        protected override void InsertItem(int index, BarItem item)
        {
            base.InsertItem(index, item);
            item.Manager = manager;
            item.Owner = this;
            item.ItemClick += OnItemClick;
        }

        /// <summary>An item taken from the manager loses its links.</summary>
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
            manager.OnItemClick(e.Item);
        }
    }

    /// <summary>The bars of a bar manager, found by index or name.</summary>
    public class Bars : Collection<Bar>
    {
        private readonly BarManager manager;

        internal Bars(BarManager manager)
        {
            this.manager = manager;
        }

        public Bar this[string name]
        {
            get
            {
                foreach (var bar in this)
                {
                    if (bar.BarName == name)
                    {
                        return bar;
                    }
                }

                return null;
            }
        }

        public void AddRange(Bar[] bars)
        {
            foreach (var bar in bars)
            {
                Add(bar);
            }
        }

        protected override void InsertItem(int index, Bar item)
        {
            base.InsertItem(index, item);
            item.Manager = manager;
            manager.Place(item);
        }
    }

    /// <summary>The side of the form a bar sticks to.</summary>
    public enum BarDockStyle
    {
        None,
        Left,
        Top,
        Right,
        Bottom,
        Standalone,
    }

    [Flags]
    public enum BarCanDockStyle
    {
        Floating = 1,
        Left = 2,
        Top = 4,
        Right = 8,
        Bottom = 16,
        Standalone = 32,
        All = 63,
    }
}
