// Stand-in for DevExpress.XtraBars.Docking.DockPanel and ControlContainer (no registry serves
// DevExpress): a WinForms Panel docked to a side of its form, with its caption (and image) drawn
// in a title strip; the controls put into it go into its ControlContainer. A panel docked "as a
// tab" of another takes that panel's side and stands beside it.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraBars.Docking
{
    public class DockPanel : Panel
    {
        private const int CaptionHeight = 22;

        private DockingStyle dock;
        private DockVisibility visibility = DockVisibility.Visible;

        public DockPanel()
            : this(true, DockingStyle.Left, null)
        {
        }

        public DockPanel(bool createControlContainer, DockingStyle dock, DockManager dockManager)
        {
            Padding = new Padding(2, CaptionHeight, 2, 2);
            Size = new Size(200, 200);
            DoubleBuffered = true;
            if (createControlContainer)
            {
                ControlContainer = new ControlContainer { Dock = DockStyle.Fill };
                Controls.Add(ControlContainer);
            }

            Dock = dock;
            ImageOptions.Changed += (s, e) => Invalidate();
            dockManager?.AddPanel(this);
        }

        public event VisibilityChangedEventHandler VisibilityChanged;

        /// <summary>Raised when the panel is closed (hidden).</summary>
        public event DockPanelEventHandler ClosedPanel;

        public DockManager Manager { get; internal set; }

        public Guid ID { get; set; } = Guid.NewGuid();

        public ControlContainer ControlContainer { get; private set; }

        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public DockPanelOptions Options { get; } = new DockPanelOptions();

        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();

        public Image Image
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        public Size OriginalSize { get; set; }

        public override string Text
        {
            get => base.Text;
            set
            {
                base.Text = value;
                Invalidate();
            }
        }

        /// <summary>The side of the form the panel sticks to.</summary>
        public new DockingStyle Dock
        {
            get => dock;
            set
            {
                dock = value;
                // DockingStyle.Float only clears the WinForms dock, so the panel stays where it is
                // on its form. DevExpress instead moves a floating panel into a float form of its
                // own.
                base.Dock = value == DockingStyle.Top ? DockStyle.Top
                    : value == DockingStyle.Bottom ? DockStyle.Bottom
                    : value == DockingStyle.Right ? DockStyle.Right
                    : value == DockingStyle.Fill ? DockStyle.Fill
                    : value == DockingStyle.Float ? DockStyle.None
                    : DockStyle.Left;
            }
        }

        public DockVisibility Visibility
        {
            get => visibility;
            set
            {
                if (visibility == value)
                {
                    return;
                }

                visibility = value;
                Visible = value != DockVisibility.Hidden;
                VisibilityChanged?.Invoke(this, new VisibilityChangedEventArgs(this, value));
                if (value == DockVisibility.Hidden)
                {
                    ClosedPanel?.Invoke(this, new DockPanelEventArgs(this));
                }
            }
        }

        /// <summary>Joins the panel to another one: it takes that panel's side.</summary>
        public void DockAsTab(DockPanel panel)
        {
            if (Manager != null && !Manager.CanStartDocking(this))
            {
                return;
            }

            // No tab container is made here. DevExpress instead gathers both panels into one
            // tabbed container, with a tab for each.
            Dock = panel.Dock;
            if (panel.Parent != null && Parent != panel.Parent)
            {
                panel.Parent.Controls.Add(this);
            }
        }

        public void Close()
        {
            Visibility = DockVisibility.Hidden;
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (ControlContainer != null && e.Control != ControlContainer)
            {
                ControlContainer.Controls.Add(e.Control);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var caption = new Rectangle(0, 0, Width, CaptionHeight);
            using (var back = new SolidBrush(SystemColors.Control))
            {
                e.Graphics.FillRectangle(back, caption);
            }

            var x = 4;
            if (Image != null)
            {
                e.Graphics.DrawImage(Image, new Rectangle(x, (CaptionHeight - 16) / 2, 16, 16));
                x += 20;
            }

            TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(x, 0, Width - x, CaptionHeight), ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
            if (!Appearance.BorderColor.IsEmpty)
            {
                using (var pen = new Pen(Appearance.BorderColor))
                {
                    e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
                }
            }
        }
    }

    /// <summary>The client area of a dock panel.</summary>
    public class ControlContainer : Panel
    {
    }

    public class DockPanelOptions
    {
        public bool AllowDockAsTabbedDocument { get; set; } = true;

        public bool AllowDockBottom { get; set; } = true;

        public bool AllowDockFill { get; set; } = true;

        public bool AllowDockRight { get; set; } = true;

        public bool AllowDockTop { get; set; } = true;

        public bool AllowFloating { get; set; } = true;

        public bool FloatOnDblClick { get; set; } = true;

        public bool ShowCloseButton { get; set; } = true;

        public bool ShowMaximizeButton { get; set; } = true;
    }

    public delegate void DockPanelEventHandler(object sender, DockPanelEventArgs e);

    public class DockPanelEventArgs : EventArgs
    {
        public DockPanelEventArgs(DockPanel panel)
        {
            Panel = panel;
        }

        public DockPanel Panel { get; }
    }

    public delegate void VisibilityChangedEventHandler(object sender, VisibilityChangedEventArgs e);

    public class VisibilityChangedEventArgs : EventArgs
    {
        public VisibilityChangedEventArgs(DockPanel panel, DockVisibility visibility)
        {
            Panel = panel;
            Visibility = visibility;
        }

        public DockPanel Panel { get; }

        public DockVisibility Visibility { get; }
    }
}
