/*
 * Hyperlink label that shows the given caption as white link text, two points larger than the
 * inherited font, and underlines it only while the pointer hovers over it.
 */
using System.Windows.Forms;
using DevExpress.XtraEditors;
using System.Drawing;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// Элемент гиперссылки для уведомления.
    /// </summary>
    public class ClosedNotificationLinkControl : HyperlinkLabelControl
    {
        private const int FontSizeDelta = 2;

        /// <inheritdoc/>
        public ClosedNotificationLinkControl(string caption)
        {
            Text = caption;
            Appearance.LinkColor = Color.White;
            Appearance.FontSizeDelta = FontSizeDelta;
            LinkBehavior = LinkBehavior.HoverUnderline;
        }
    }
}
