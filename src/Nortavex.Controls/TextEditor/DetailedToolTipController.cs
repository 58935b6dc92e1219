/*
 * Tooltip controller that replaces the tooltip for rich-edit hyperlinks with an HTML one: the
 * link's tooltip as title, then its target URI and a bold localized hint from the business item.
 */
using OblaTec.BW2Browser.BusinessObjects;
using DevExpress.Utils;
using DevExpress.XtraRichEdit.Model;

namespace Nortavex.Controls.TextEditor
{
    public class DetailedToolTipController : ToolTipController
    {
        private BusinessItem bi;

        public DetailedToolTipController(BusinessItem bi)
        {
            this.bi = bi;
        }

        protected override void OnBeforeShow(ToolTipControllerShowEventArgs e)
        {
            var obj = e.SelectedObject;
            // Exact type match, so subclasses of HyperlinkInfo fall through to the default
            // behaviour.
            if (obj != null && obj.GetType() == typeof(HyperlinkInfo))
            {
                var hyperlinkInfo = obj as HyperlinkInfo;
                e.AllowHtmlText = DefaultBoolean.True;
                e.Title = hyperlinkInfo.ToolTip;
                var tooltip = hyperlinkInfo.NavigateUri;
                // For a target "x" and hint "h" this yields "x<br><b>h</b>".
                tooltip = tooltip + "<br><b>" + bi.GetCaptionByKey("HyperlinkTooltip") + "</b>";
                e.ToolTip = tooltip;
                e.Show = true;
            }
            base.OnBeforeShow(e);
        }

        protected override void Dispose(bool disposing)
        {
            bi = null;
            base.Dispose(disposing);
        }
    }
}
