// Stand-in for MailBee.NET (not served by any registry): the HTML to plain-text conversion of
// message bodies, over MimeKit's HTML tokenizer.
using System.IO;
using System.Text;
using MimeKit.Text;

namespace MailBee.Mime
{
    internal static class HtmlText
    {
        public static string ToPlain(string html, HtmlToPlainConvertOptions options)
        {
            var sb = new StringBuilder();
            var tokenizer = new HtmlTokenizer(new StringReader(html));
            var hidden = 0;
            string href = null;
            var linkStart = 0;
            while (tokenizer.ReadNextToken(out var token))
            {
                if (token is HtmlDataToken data)
                {
                    if (hidden == 0) AppendCollapsed(sb, data.Data);
                    continue;
                }
                if (!(token is HtmlTagToken tag)) continue;
                switch (tag.Id)
                {
                    case HtmlTagId.Script:
                    case HtmlTagId.Style:
                    case HtmlTagId.Head:
                    case HtmlTagId.Title:
                        if (!tag.IsEmptyElement) hidden += tag.IsEndTag ? (hidden > 0 ? -1 : 0) : 1;
                        break;
                    case HtmlTagId.Br:
                        sb.Append("\r\n");
                        break;
                    case HtmlTagId.P:
                    case HtmlTagId.Div:
                    case HtmlTagId.TR:
                    case HtmlTagId.LI:
                    case HtmlTagId.H1:
                    case HtmlTagId.H2:
                    case HtmlTagId.H3:
                    case HtmlTagId.H4:
                    case HtmlTagId.H5:
                    case HtmlTagId.H6:
                    case HtmlTagId.Table:
                        if (sb.Length > 0 && !EndsWithNewLine(sb)) sb.Append("\r\n");
                        break;
                    case HtmlTagId.A when !tag.IsEndTag:
                        href = null;
                        foreach (var attribute in tag.Attributes)
                            if (attribute.Id == HtmlAttributeId.Href) href = attribute.Value;
                        linkStart = sb.Length;
                        break;
                    case HtmlTagId.A:
                        var linkText = sb.ToString(linkStart, sb.Length - linkStart).Trim();
                        if ((options & HtmlToPlainConvertOptions.UseLinkURLs) != 0 && !string.IsNullOrEmpty(href) && linkText != href)
                            sb.Append(" <").Append(href).Append('>');
                        href = null;
                        break;
                }
            }
            return sb.ToString().Trim();
        }

        private static void AppendCollapsed(StringBuilder sb, string text)
        {
            foreach (var c in text)
            {
                if (char.IsWhiteSpace(c))
                {
                    if (sb.Length > 0 && !char.IsWhiteSpace(sb[sb.Length - 1])) sb.Append(' ');
                }
                else sb.Append(c);
            }
        }

        private static bool EndsWithNewLine(StringBuilder sb)
        {
            // A line that ends in a collapsed space counts as ended when the space follows a break.
            var i = sb.Length - 1;
            while (i >= 0 && sb[i] == ' ') i--;
            return i < 0 || sb[i] == '\n';
        }
    }
}
