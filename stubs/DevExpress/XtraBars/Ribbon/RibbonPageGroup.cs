// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPageGroup (no registry serves DevExpress): a
// captioned group of large buttons on a ribbon page. Each linked item is a flat WinForms Button
// with its large image above its caption; a click raises the item's ItemClick.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraBars.Ribbon.Drawing;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPageGroup
    {
        private const int ButtonHeight = 72;
        private const int ButtonMinWidth = 64;

        private readonly FlowLayoutPanel buttons;

        public RibbonPageGroup(string text)
        {
            Text = text;
            Panel = new Panel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(2, 2, 2, RibbonPageGroupPainter.CaptionHeight), Margin = new Padding(0) };
            buttons = new FlowLayoutPanel { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Location = new Point(2, 2), Margin = new Padding(0) };
            Panel.Controls.Add(buttons);
            Panel.Paint += (s, e) => RibbonPageGroupPainter.Draw(e.Graphics, Panel.ClientRectangle, Text, Panel.Font);
            ItemLinks = new BarItemLinkCollection(AddButton);
        }

        public string Text { get; set; }

        public BarItemLinkCollection ItemLinks { get; }

        internal Panel Panel { get; }

        private void AddButton(BarItem item)
        {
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
                button.Text = item.Caption;
                button.Image = item.ImageOptions.LargeImage ?? item.ImageOptions.Image;
                button.Enabled = item.Enabled;
                button.Visible = item.IsVisible;
                var textWidth = TextRenderer.MeasureText(item.Caption ?? string.Empty, button.Font).Width + 12;
                button.Width = System.Math.Max(ButtonMinWidth, textWidth);
            });
            buttons.Controls.Add(button);
        }
    }
}
