// Stand-in for DevExpress.XtraLayout.LayoutControlItem (no registry serves DevExpress): a control
// with its caption to the left, shown by a WinForms Panel holding a Label and the control.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraLayout
{
    public class LayoutControlItem : BaseLayoutItem, System.ComponentModel.ISupportInitialize
    {
        private const int Gap = 4;
        private const int MinStretchHeight = 40;

        private readonly ItemPanel panel;
        private readonly Label label;
        private Control control;
        private TextAlignModeItem textAlignMode = TextAlignModeItem.UseParentOptions;
        private Size textSize;

        public LayoutControlItem()
        {
            label = new Label { AutoEllipsis = true, TextAlign = ContentAlignment.MiddleLeft };
            panel = new ItemPanel(this);
            panel.Controls.Add(label);
        }

        public Control Control
        {
            get => control;
            set
            {
                if (control != null)
                {
                    panel.Controls.Remove(control);
                }

                control = value;
                if (control != null)
                {
                    panel.Controls.Add(control);
                }

                OnAppearanceChanged();
            }
        }

        public TextAlignModeItem TextAlignMode
        {
            get => textAlignMode;
            set
            {
                textAlignMode = value;
                OnAppearanceChanged();
            }
        }

        /// <summary>The caption's size when TextAlignMode is CustomSize (a height of 0: as needed).</summary>
        public Size TextSize
        {
            get => textSize;
            set
            {
                textSize = value;
                OnAppearanceChanged();
            }
        }

        /// <summary>
        /// This property and the three that follow are only stored in this stub, and Arrange never
        /// reads them. In DevExpress they decide where the control sits inside the item's client
        /// area and whether it fills that area.
        /// </summary>
        public System.Drawing.ContentAlignment ControlAlignment { get; set; } = ContentAlignment.TopLeft;

        public bool TrimClientAreaToControl { get; set; } = true;

        public DevExpress.Utils.VertAlignment ContentVertAlignment { get; set; }

        public DevExpress.Utils.HorzAlignment ContentHorzAlignment { get; set; }

        public bool FillControlToClientArea { get; set; } = true;

        /// <summary>
        /// BeginInit does nothing in this stub, unlike DevExpress, where it holds back layout
        /// updates until EndInit. Here each property setter still calls OnAppearanceChanged
        /// straight away.
        /// </summary>
        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Parent?.Relayout();
        }

        internal override Control Host => panel;

        internal override bool Stretches => control is TextBoxBase box && box.Multiline;

        internal override int PreferredHeight
        {
            get
            {
                var labelHeight = TextVisible ? label.PreferredHeight : 0;
                var controlHeight = control == null ? 0
                    : Stretches ? MinStretchHeight
                    : control is Label controlLabel ? controlLabel.PreferredHeight
                    : control.Height;
                return Math.Max(labelHeight, controlHeight) + 2 * Gap;
            }
        }

        internal override int PreferredWidth => 2 * Gap + (TextVisible ? CaptionWidth + Gap : 0) + (control?.MinimumSize.Width ?? 0);

        private int CaptionWidth => textAlignMode == TextAlignModeItem.CustomSize ? textSize.Width : TextRenderer.MeasureText(Text ?? string.Empty, label.Font).Width + Gap;

        internal override void OnAppearanceChanged()
        {
            label.Text = Text;
            label.Visible = TextVisible;
            base.OnAppearanceChanged();
        }

        private void Arrange()
        {
            var bounds = panel.ClientRectangle;
            var x = bounds.Left + Gap;
            var inner = bounds.Height - 2 * Gap;
            if (TextVisible)
            {
                var width = textAlignMode == TextAlignModeItem.CustomSize ? textSize.Width : Math.Min(CaptionWidth, bounds.Width / 2);
                var height = textAlignMode == TextAlignModeItem.CustomSize && textSize.Height > 0 ? textSize.Height : label.PreferredHeight;
                label.SetBounds(x, bounds.Top + Gap + Math.Max(0, (Math.Min(inner, control?.Height ?? inner) - height) / 2), width, height);
                x += width + Gap;
            }

            if (control != null)
            {
                var height = Stretches ? inner : Math.Min(inner, control is Label l ? l.PreferredHeight : control.Height);
                control.SetBounds(x, bounds.Top + Gap, Math.Max(0, bounds.Right - Gap - x), height);
            }
        }

        /// <summary>The WinForms Panel that shows the item.</summary>
        private sealed class ItemPanel : Panel
        {
            private readonly LayoutControlItem item;

            public ItemPanel(LayoutControlItem item)
            {
                this.item = item;
                Margin = Padding.Empty;
            }

            protected override void OnLayout(LayoutEventArgs levent)
            {
                base.OnLayout(levent);
                item.Arrange();
            }
        }
    }
}
