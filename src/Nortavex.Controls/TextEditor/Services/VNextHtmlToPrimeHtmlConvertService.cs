/*
 * Rewrites editor HTML for the Prime client. Image paths under the three relative image folders
 * are pointed at Temp_files, and a fragment without its own html element is wrapped in a full
 * document with the default CSS. Null and empty input are returned unchanged.
 */
namespace Nortavex.Controls.TextEditor.Services
{
    public class VNextHtmlToPrimeHtmlConvertService
    {
        public const string VNEXT_QUESTION_IMAGE_URL = "GetQuestionImage";

        public const string VNEXT_ANSWER_IMAGE_URL = "GetAnswerImage";

        public const string VNEXT_SERVICE_ORDER_IMAGE_URL = "GetServiceOrderImage";

        private const string vnextQuestionImagePath = "../GetQuestionImage/";

        private const string vnextAnswerImagePath = "../GetAnswerImage/";

        private const string vnextServiceOrderImagePath = "../GetServiceOrderImage/";

        /// <summary>
        /// Holds the bare folder names, without the leading "../" or trailing slash used in the
        /// replacement paths below.
        /// </summary>
        public static readonly string[] ImageUrls = new[] { VNEXT_QUESTION_IMAGE_URL, VNEXT_ANSWER_IMAGE_URL, VNEXT_SERVICE_ORDER_IMAGE_URL };

        /// <summary>
        /// convert html to the prime html
        /// 1. Prime client works with image paths like "Temp_files/filename.jpeg".  
        /// vnext stores images like "GetQuestionImage/filename.jpeg","GetAnswerImage/filename.jpeg" or "GetServiceOrderImage/filename.jpeg"
        /// So we should convert path from vnext path to prime path format
        /// </summary>
        public string Convert(string html)
        {
            if (!string.IsNullOrEmpty(html))
            {
                // Only the "../"-prefixed forms are rewritten. For example,
                // "../GetAnswerImage/a.png" becomes "Temp_files/a.png", but "GetAnswerImage/a.png"
                // stays as it is.
                html = html.Replace(vnextQuestionImagePath, "Temp_files/")
                    .Replace(vnextAnswerImagePath, "Temp_files/")
                    .Replace(vnextServiceOrderImagePath, "Temp_files/");

                // Wrapping happens if either the opening or the closing tag is missing. The search
                // is case-sensitive, so "<HTML>" counts as missing.
                if (html.IndexOf("<html") < 0 || html.IndexOf("</html>") < 0)
                {
                    var css = FormattedTextConverter.GetDefaultCss();

                    html = @"<html>" +
                           @"<head>" +
                           @"<style>" + css + @"</style>" +
                           @"</head>" +
                           @"<body>" + html + @"</body>" +
                           @"</html>";
                }
            }
            return html;
        }
    }
}
