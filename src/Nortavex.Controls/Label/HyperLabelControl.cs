/*
 * A DevExpress label that renders HTML-formatted text and dispatches clicked hyperlinks:
 * portal-scheme links go to Utils.OpenPortalLink, absolute http or https links to Process.Start,
 * and any other link is ignored.
 */
using System;
using System.Diagnostics;

namespace Nortavex.Controls.Label
{
    public class HyperLabelControl : DevExpress.XtraEditors.LabelControl
    {
        public HyperLabelControl() : base()
        {
            AllowHtmlString = true;
            HyperlinkClick += OnHyperlinkClick;
        }

        private void OnHyperlinkClick(object sender, DevExpress.Utils.HyperlinkClickEventArgs e)
        {
            // The scheme text matches anywhere in the link, not only as a prefix, and is tested
            // before the web case.
            if (e.Link.IndexOf("primeref://") >= 0)
            {
                Utils.OpenPortalLink(e.Link);
            }
            else if (Uri.TryCreate(e.Link, UriKind.Absolute, out var uri)
                && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
            {
                Process.Start(uri.AbsoluteUri);
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // The handler is detached after base disposal has run.
            this.HyperlinkClick -= OnHyperlinkClick;
        }
    }
}
