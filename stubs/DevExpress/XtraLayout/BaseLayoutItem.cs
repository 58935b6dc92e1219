// Stand-in for DevExpress.XtraLayout.BaseLayoutItem (no registry serves DevExpress): what items
// and groups of a layout share: text, visibility and the WinForms control that shows them.
using System.Windows.Forms;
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
