// Stand-in for DevExpress.XtraBars.BarItem (no registry serves DevExpress): a command of a
// ribbon, bar, status bar or popup menu. Each place that shows the item holds a BarItemLink;
// the WinForms control or tool strip item made for a link follows the item's caption, image,
// Enabled and Visibility.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using DevExpress.Utils;

namespace DevExpress.XtraBars
{
    public class BarItem : Component, System.Windows.Forms.IBindableComponent
    {
        private System.Windows.Forms.ControlBindingsCollection dataBindings;
        private readonly List<Action> linkUpdates = new List<Action>();
        private string caption;
        private bool enabled = true;
        private BarItemVisibility visibility = BarItemVisibility.Always;

        public BarItem()
        {
            ImageOptions.Changed += (s, e) => UpdateLinks();
        }

        public BarItem(BarManager manager, string caption)
            : this()
        {
            this.caption = caption;
            manager?.Items.Add(this);
        }

        public event ItemClickEventHandler ItemClick;

        public int Id { get; set; }

        public string Name { get; set; }

        public object Tag { get; set; }

        public string Hint { get; set; }

        public BarManager Manager { get; set; }

        /// <summary>The items collection (of a bar manager or ribbon) that holds the item.</summary>
        internal System.Collections.Generic.IEnumerable<BarItem> Owner { get; set; }

        /// <summary>Bindings of the item's properties (EditValue...) to data.</summary>
        public System.Windows.Forms.ControlBindingsCollection DataBindings => dataBindings ?? (dataBindings = new System.Windows.Forms.ControlBindingsCollection(this));

        public System.Windows.Forms.BindingContext BindingContext { get; set; } = new System.Windows.Forms.BindingContext();

        /// <summary>The links that show this item, one for each collection it was added to.</summary>
        public BarItemLinks Links { get; } = new BarItemLinks();

        public string Caption
        {
            get => caption;
            set
            {
                caption = value;
                UpdateLinks();
            }
        }

        public bool Enabled
        {
            get => enabled;
            set
            {
                enabled = value;
                UpdateLinks();
            }
        }

        public BarItemVisibility Visibility
        {
            get => visibility;
            set
            {
                visibility = value;
                UpdateLinks();
            }
        }

        public BarItemLinkAlignment Alignment { get; set; }

        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();

        public DefaultBoolean AllowHtmlText { get; set; } = DefaultBoolean.Default;

        public BarItemPaintStyle PaintStyle { get; set; }

        /// <summary>The look of the item's links in each state.</summary>
        public BarItemAppearances ItemAppearance { get; } = new BarItemAppearances();

        public Image Glyph
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        public Image LargeGlyph
        {
            get => ImageOptions.LargeImage;
            set => ImageOptions.LargeImage = value;
        }

        /// <summary>Shown on the ribbon and in menus; Never hides every link.</summary>
        internal bool IsVisible => visibility != BarItemVisibility.Never;

        /// <summary>Raises ItemClick, as a click on one of the item's links does.</summary>
        public void PerformClick()
        {
            if (enabled)
            {
                OnClick();
                ItemClick?.Invoke(this, new ItemClickEventArgs(this));
            }
        }

        /// <summary>Registers how a link shows the item; it runs now and after each change.</summary>
        internal void AddLink(Action update)
        {
            linkUpdates.Add(update);
            update();
        }

        internal virtual void OnClick()
        {
        }

        protected void UpdateLinks()
        {
            foreach (var update in linkUpdates.ToArray())
            {
                update();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                while (Links.Count > 0)
                {
                    Links[0].Links.Remove(Links[0]);
                }

                linkUpdates.Clear();
            }

            base.Dispose(disposing);
        }
    }

    public enum BarItemPaintStyle
    {
        Standard,
        Caption,
        CaptionInMenu,
        CaptionGlyph,
    }

    public class BarItemAppearances
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();

        public AppearanceObject Hovered { get; } = new AppearanceObject();

        public AppearanceObject Pressed { get; } = new AppearanceObject();

        public AppearanceObject Disabled { get; } = new AppearanceObject();
    }

    /// <summary>The links of one item (BarItem.Links).</summary>
    public class BarItemLinks : System.Collections.ObjectModel.Collection<BarItemLink>
    {
    }
}
