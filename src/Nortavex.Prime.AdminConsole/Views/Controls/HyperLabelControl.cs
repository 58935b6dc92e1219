/*
 * A DevExpress label that renders its text as HTML and opens any hyperlink the user clicks by
 * passing the link to Process.Start.
 */
using DevExpress.Utils;
using DevExpress.XtraEditors;

namespace Nortavex.Prime.AdminConsole.Views.Controls
{
    /// <summary>
    /// Label control that opens its hyperlinks.
    /// </summary>
    public class HyperLabelControl : LabelControl
    {
        public HyperLabelControl()
        {
            // Hyperlink clicks are only raised when HTML formatting is enabled.
            AllowHtmlString = true;
            HyperlinkClick += HyperLabelControl_HyperlinkClick;
        }

        private void HyperLabelControl_HyperlinkClick(object sender, HyperlinkClickEventArgs e)
        {
            System.Diagnostics.Process.Start(e.Link);
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            HyperlinkClick -= HyperLabelControl_HyperlinkClick;
        }
    }
}
