// Stand-in for DevExpress.XtraEditors.LabelControl (no registry serves DevExpress): a WinForms
// Label. With AllowHtmlString, <href=address>text</href> in Text shows as a link (the text,
// blue and underlined) and a click on it raises HyperlinkClick with the address.
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraEditors
{
    public class LabelControl : Label
    {
        private static readonly Regex LinkPattern = new Regex("<href=([^>]*)>(.*?)</href>", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        private string markup;
        private bool allowHtmlString;
        private string link;
        private string linkText;

        public event HyperlinkClickEventHandler HyperlinkClick;

        /// <summary>The colours, font and text options the caller sets for the label.</summary>
        public AppearanceObject Appearance => appearance ?? (appearance = CreateAppearance());

        private AppearanceObject appearance;

        /// <summary>Vertical: the label keeps its width and grows in height to wrap its text.</summary>
        public LabelAutoSizeMode AutoSizeMode
        {
            get => autoSizeMode;
            set
            {
                autoSizeMode = value;
                AutoSize = value == LabelAutoSizeMode.Horizontal || value == LabelAutoSizeMode.Default;
                if (value == LabelAutoSizeMode.Vertical)
                {
                    Height = GetPreferredSize(new Size(Width, 0)).Height;
                }
            }
        }

        private LabelAutoSizeMode autoSizeMode;

        /// <summary>A vertically auto-sized label wraps its text again at its new width (e.g. once docked).</summary>
        protected override void OnSizeChanged(System.EventArgs e)
        {
            base.OnSizeChanged(e);
            if (autoSizeMode == LabelAutoSizeMode.Vertical)
            {
                Height = GetPreferredSize(new Size(Width, 0)).Height;
            }
        }

        protected virtual AppearanceObject CreateAppearance() => new AppearanceObject();

        public bool AllowHtmlString
        {
            get => allowHtmlString;
            set
            {
                allowHtmlString = value;
                Text = markup;
            }
        }

        /// <summary>The text as given, tags included; the label shows it without the tags.</summary>
        public override string Text
        {
            get => markup ?? base.Text;
            set
            {
                markup = value;
                link = null;
                linkText = null;
                var shown = value;
                if (allowHtmlString && value != null)
                {
                    var match = LinkPattern.Match(value);
                    if (match.Success)
                    {
                        link = match.Groups[1].Value.Trim('"', '\'');
                        linkText = match.Groups[2].Value;
                    }

                    shown = LinkPattern.Replace(value, "$2");
                }

                base.Text = shown;
                Cursor = link == null ? Cursors.Default : Cursors.Hand;
                ForeColor = link == null ? SystemColors.ControlText : Color.Blue;
                Font = new Font(Font, link == null ? FontStyle.Regular : FontStyle.Underline);
            }
        }

        /// <summary>Paints the shown text (Label would paint Text, the markup with its tags).</summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            // ContentAlignment: Top* = 0x001..0x004, Middle* = 0x010..0x040, Bottom* = 0x100..0x400.
            var a = (int)TextAlign;
            var flags = TextFormatFlags.WordBreak
                | ((a & 0x222) != 0 ? TextFormatFlags.HorizontalCenter : (a & 0x444) != 0 ? TextFormatFlags.Right : TextFormatFlags.Left)
                | ((a & 0x070) != 0 ? TextFormatFlags.VerticalCenter : (a & 0x700) != 0 ? TextFormatFlags.Bottom : TextFormatFlags.Top);
            TextRenderer.DrawText(e.Graphics, base.Text, Font, ClientRectangle, Enabled ? ForeColor : SystemColors.GrayText, flags);
        }

        protected override void OnClick(System.EventArgs e)
        {
            base.OnClick(e);
            if (link != null)
            {
                HyperlinkClick?.Invoke(this, new HyperlinkClickEventArgs(link, linkText));
            }
        }
    }
}
