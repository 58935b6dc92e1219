/*
 * Describes one layout placeholder: its text in a layout, the text left in HTML or plain-text
 * output, the formatting used when content is merged, and the pair of named HTML anchors around
 * its area. For example, anchor name signature gives the names signature_begin and signature_end,
 * and StartAnchor <a name="signature_begin"></a>.
 */
using Nortavex.Controls;
using System.Web;
using System.Collections.Concurrent;
using FormattingOptions = Nortavex.Controls.FormattedTextConverter.FormattingOptions;

namespace Nortavex.Business.EmailAccountInfos
{
    public class EmailLayoutPlaceholder
    {
        public string LayoutPlaceholder { get; private set; }
        public string HtmlPlaceholder { get; private set; }
        public string PlainTextPlaceholder { get; private set; }
        public FormattedTextConverter.FormattingOptions FormattingOption { get; private set; }
        public string StartAnchorName { get; private set; }
        public string EndAnchorName { get; private set; }
        public string StartAnchor { get; private set; }
        public string EndAnchor { get; private set; }

        public EmailLayoutPlaceholder(string layoutPlaceholder, string emailPlaceholder, FormattedTextConverter.FormattingOptions formattingOption, string anchorName)
        {
            this.LayoutPlaceholder = layoutPlaceholder;
            this.FormattingOption = formattingOption;
            this.StartAnchorName = anchorName + "_begin";
            this.EndAnchorName = anchorName + "_end";
            // The plain-text placeholder is used as is. The HTML one is HTML-encoded, so
            // characters such as < or & stay literal text inside the anchor area.
            this.PlainTextPlaceholder = emailPlaceholder;
            if (PlainTextPlaceholder == " ")
            {
                // replacing the placeholder with " " would cause the signature to not display correctly when it intended to be left-aligned or right-aligned
                this.HtmlPlaceholder = "&nbsp";
            }
            else
            {
                this.HtmlPlaceholder = HttpUtility.HtmlEncode(emailPlaceholder);
            }

            // These anchor names are the bookmark names that OriginalEmailContent.RemoveBookmarks
            // looks for.
            this.StartAnchor = "<a name=\"" + StartAnchorName + "\"></a>";
            this.EndAnchor = "<a name=\"" + EndAnchorName + "\"></a>";
        }
    }
}
