// Stand-in for DevExpress.Utils.Menu.DXMenuItem (no registry serves DevExpress): one entry of a
// popup menu; the stand-in controls show it as a WinForms ToolStripMenuItem.
using System;
using System.Drawing;

namespace DevExpress.Utils.Menu
{
    public class DXMenuItem
    {
        public DXMenuItem()
        {
        }

        public DXMenuItem(string caption)
        {
            Caption = caption;
        }

        public DXMenuItem(string caption, EventHandler click)
            : this(caption)
        {
            if (click != null)
            {
                Click += click;
            }
        }

        public DXMenuItem(string caption, EventHandler click, Image image)
            : this(caption, click)
        {
            Image = image;
        }

        public event EventHandler Click;

        public string Caption { get; set; }

        public object Tag { get; set; }

        public bool BeginGroup { get; set; }

        public Image Image
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        public DXMenuItemImageOptions ImageOptions { get; } = new DXMenuItemImageOptions();

        public bool Visible { get; set; } = true;

        /// <summary>False: the entry is shown greyed out and can't be clicked.</summary>
        public bool Enabled { get; set; } = true;

        public bool CloseMenuOnClick { get; set; } = true;

        /// <summary>Raises Click, as a click on the shown menu entry does.</summary>
        public void PerformClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>A menu entry shown with a check mark when Checked.</summary>
    public class DXMenuCheckItem : DXMenuItem
    {
        public DXMenuCheckItem(string caption, bool check, Image image, EventHandler checkedChanged)
            : base(caption, checkedChanged, image)
        {
            Checked = check;
        }

        public bool Checked { get; set; }
    }
}
