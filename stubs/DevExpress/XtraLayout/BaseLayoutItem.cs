// Stand-in for DevExpress.XtraLayout.BaseLayoutItem (no registry serves DevExpress): what items
// and groups of a layout share: text, visibility and the WinForms control that shows them.
using System.Windows.Forms;
using Padding = DevExpress.XtraLayout.Utils.Padding;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    public abstract class BaseLayoutItem
    {
        private string text;
        private bool textVisible = true;
        private LayoutVisibility visibility = LayoutVisibility.Always;

        public string Text
        {
            get => text;
            set
            {
                text = value;
                OnAppearanceChanged();
            }
        }

        public bool TextVisible
        {
            get => textVisible;
            set
            {
                textVisible = value;
                OnAppearanceChanged();
            }
        }

        public LayoutVisibility Visibility
        {
            get => visibility;
            set
            {
                visibility = value;
                Host.Visible = IsVisible;
                Parent?.Relayout();
            }
        }

        public LayoutControlGroup Parent { get; internal set; }

        public string Name { get; set; }

        /// <summary>Position and size as the designer gave them; the stand-in groups stack their items.</summary>
        public System.Drawing.Point Location { get; set; }

        public System.Drawing.Size Size { get; set; }

        public System.Drawing.Size MinSize { get; set; }

        public System.Drawing.Size MaxSize { get; set; }

        public SizeConstraintsType SizeConstraintsType { get; set; }

        public Padding Padding
        {
            get => padding;
            set
            {
                padding = value;
                Host.Padding = value;
            }
        }

        public Padding Spacing { get; set; }

        public DevExpress.Utils.Locations TextLocation { get; set; }

        private Padding padding;

        public OptionsTableLayoutItem OptionsTableLayoutItem => optionsTableLayoutItem ?? (optionsTableLayoutItem = new OptionsTableLayoutItem(() => Parent?.Relayout()));

        private OptionsTableLayoutItem optionsTableLayoutItem;

        internal bool IsVisible => visibility != LayoutVisibility.Never;

        /// <summary>The control that shows the item inside its group.</summary>
        internal abstract Control Host { get; }

        /// <summary>The height the item asks for when stacked in a group.</summary>
        internal abstract int PreferredHeight { get; }

        /// <summary>True when the item takes a share of the height left over in its group.</summary>
        internal abstract bool Stretches { get; }

        internal virtual void OnAppearanceChanged()
        {
            Host.PerformLayout();
            Host.Invalidate();
            Parent?.Relayout();
        }
    }
}
