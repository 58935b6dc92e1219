using System.Text.RegularExpressions;
using Nortavex.Controls;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// The remarks text the previews show (Activity_PreviewRemarks): the remarks (RTF, HTML or
    /// plain text) as plain text on one line, whitespace runs made one space, cut to maxLength
    /// with "..." at the end of a cut text. Never null, so the preview job's query does not find
    /// a converted activity again.
    /// </summary>
    public class PreviewRemarksConverter : IPreviewRemarksConverter
    {
        private static readonly Regex Whitespace = new Regex(@"\s+");

        public string Convert(string source, int maxLength = 0)
        {
            string text = FormattedTextConverter.ConvertToPlainText(source);
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }

            text = Whitespace.Replace(text, " ").Trim();
            return maxLength > 0 ? text.TruncateTo(maxLength, addEllipsis: true) : text;
        }
    }
}
