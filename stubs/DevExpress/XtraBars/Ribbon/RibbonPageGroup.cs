// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageGroup (no registry serves DevExpress): a
// captioned group of large buttons on a ribbon page. Each linked item is a flat WinForms Button
// with its large image above its caption; a click raises the item's ItemClick. The buttons are
// made again whenever the links change.
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraBars.Ribbon.Drawing;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageGroup : System.ComponentModel.Component
    {
        private const int ButtonHeight = 72;
        private const int ButtonMinWidth = 64;

        private readonly FlowLayoutPanel buttons;

        public RibbonPageGroup()
            : this(null)
        {
        }

        public RibbonPageGroup(string text)
        {
            Text = text;
            Panel = new Panel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(2, 2, 2, RibbonPageGroupPainter.CaptionHeight), Margin = new Padding(0) };
            buttons = new FlowLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Location = new Point(2, 2), Margin = new Padding(0) };
            Panel.Controls.Add(buttons);
            Panel.Paint += (s, e) => RibbonPageGroupPainter.Draw(e.Graphics, Panel.ClientRectangle, Text, Panel.Font);
            ItemLinks = new RibbonPageGroupItemLinkCollection(this, e => ShowLinks());
        }

        public string Name { get; set; }

        /// <summary>The page that holds the group.</summary>
        public RibbonPage Page { get; internal set; }

        public string Text { get; set; }

        public object Tag { get; set; }

        /// <summary>
        /// The painter draws only the caption text, so this setting has no effect here; DevExpress
        /// shows a small button in the group caption when it is true.
        /// </summary>
        public bool ShowCaptionButton { get; set; } = true;

        public bool AllowMinimize { get; set; } = true;

        public bool Visible
        {
            get => Panel.Visible;
            set => Panel.Visible = value;
        }

        public RibbonPageGroupItemLinkCollection ItemLinks { get; }

        internal Panel Panel { get; }

        private void ShowLinks()
        {
            buttons.SuspendLayout();
            foreach (var old in buttons.Controls.Cast<Control>().ToArray())
            {
                old.Dispose();
            }

            buttons.Controls.Clear();
            for (var i = 0; i < ItemLinks.Count; i++)
            {
                buttons.Controls.Add(CreateButton(ItemLinks[i]));
            }

            buttons.ResumeLayout(true);
        }

        private Control CreateButton(BarItemLink link)
        {
            var item = link.Item;
            if (item is BarEditItem editItem)
            {
                var panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new Padding(2), WrapContents = false };
                var caption = new Label { AutoSize = true };
                panel.Controls.Add(caption);
                panel.Controls.Add(BarEditor.Create(editItem));
                item.AddLink(() =>
                {
                    if (!panel.IsDisposed)
                    {
                        caption.Text = link.Caption;
                        panel.Enabled = item.Enabled;
                        panel.Visible = item.IsVisible && link.Visible;
                    }
                });
                return panel;
            }

            // Each item other than an edit item becomes one large button here, whatever its ribbon
            // style; DevExpress stacks small-style items up to three per column.
            var button = new Button
            {
                FlatStyle = FlatStyle.Flat,
                TextImageRelation = TextImageRelation.ImageAboveText,
                ImageAlign = ContentAlignment.TopCenter,
                TextAlign = ContentAlignment.BottomCenter,
                Height = ButtonHeight,
                Margin = new Padding(1),
            };
            button.FlatAppearance.BorderSize = 0;
            button.Click += (s, e) => item.PerformClick();
            item.AddLink(() =>
            {
                if (button.IsDisposed)
                {
                    return;
                }

                button.Text = link.Caption;
                button.Image = item.ImageOptions.LargeImage ?? item.ImageOptions.Image;
                button.Enabled = item.Enabled;
                button.Visible = item.IsVisible && link.Visible;
                var textWidth = TextRenderer.MeasureText(link.Caption ?? string.Empty, button.Font).Width + 12;
                button.Width = System.Math.Max(ButtonMinWidth, textWidth);
            });
            return button;
        }
    }

    /// <summary>The links of a ribbon page group.</summary>
    public class RibbonPageGroupItemLinkCollection : BarItemLinkCollection
    {
        internal RibbonPageGroupItemLinkCollection(RibbonPageGroup pageGroup, System.Action<System.ComponentModel.CollectionChangeEventArgs> changed)
            : base(null, changed)
        {
            PageGroup = pageGroup;
        }

        public RibbonPageGroup PageGroup { get; }
    }
}
