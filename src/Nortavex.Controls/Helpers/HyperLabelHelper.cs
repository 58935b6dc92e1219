using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.Utils;
using OblaTec.BW2Browser.Controls;
using Nortavex.Controls.Label;

namespace Nortavex.Controls.Helpers
{
    public static class HyperLabelHelper
    {
        /// <summary>
        /// The host ends up holding a scrolling panel around a single auto-sized label.
        /// </summary>
        public static void InitHyperTextControl(this AnyWindowsControl host, string text)
        {
            var label = new HyperLabelControl()
            {
                Text = text,
                AutoSizeMode = LabelAutoSizeMode.Horizontal,
                Dock = DockStyle.None
            };
            // With NoWrap and horizontal autosize, long lines stay on one row, and the panel's
            // AutoScroll makes them reachable.
            label.Appearance.TextOptions.WordWrap = WordWrap.NoWrap;

            var panel = new XtraPanel();
            panel.Dock = DockStyle.Fill;
            panel.AutoScroll = true;
            label.Parent = panel;

            host.SetControl(panel);
        }
    }
}
