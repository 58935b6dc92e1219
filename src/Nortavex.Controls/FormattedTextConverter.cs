/*
 * Converts rich text between RTF, HTML, plain text and the BW2 HTML format, and edits or merges
 * HTML and RTF content. Nearly every method loads its input into a short-lived
 * RichEditDocumentServer and exports it again. The input format is found by prefix and substring
 * checks (IsRtf, IsHtml, IsHtmlOrHtmlFragment, IsBW2Html). When a pictures dictionary is passed, a
 * provider built from it is registered on the server's URI stream service for the length of the
 * call and unregistered in a finally block. Default text styles come from CSS held in the portal
 * registry; they are parsed lazily and cached under a lock, and SetDefaultStyle copies the "p"
 * style into a loaded document.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Alerter;
using DevExpress.XtraBars.Docking;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraNavBar;
using DevExpress.XtraRichEdit;
using DevExpress.XtraTreeList.Nodes;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.DocumentServer;
using Bookmark = DevExpress.XtraRichEdit.API.Native.Bookmark;
using CharacterProperties = DevExpress.XtraRichEdit.API.Native.CharacterProperties;
using Document = DevExpress.XtraRichEdit.API.Native.Document;
using DocumentPosition = DevExpress.XtraRichEdit.API.Native.DocumentPosition;
using DocumentRange = DevExpress.XtraRichEdit.API.Native.DocumentRange;
using Paragraph = DevExpress.XtraRichEdit.API.Native.Paragraph;
using ParagraphAlignment = DevExpress.XtraRichEdit.API.Native.ParagraphAlignment;
using RichTextBox = System.Windows.Forms.RichTextBox;
using UnderlineType = DevExpress.XtraRichEdit.API.Native.UnderlineType;

namespace Nortavex.Controls
{
    /// <summary>
    /// Stateless apart from the cached default styles, so every public method can be called on its
    /// own; the style accessors serialize through lockobject.
    /// </summary>
    public static class FormattedTextConverter
    {
        /// <summary>
        /// Guards DefaultCssHash, DefaultCss and DefaultStyles; InitStyles reads and writes them
        /// and is only called while this lock is held.
        /// </summary>
        private static object lockobject = new object();
        /// <summary>
        /// Hash of the CSS text that was parsed last; InitStyles compares the current registry text
        /// against it to decide whether to parse again.
        /// </summary>
        private static long DefaultCssHash;
        private static string DefaultCss;
        /// <summary>
        /// Styles keyed by name (GetDefaultStyle asks for "p"), built by
        /// TextStyleFactory.ParseDefaultCss. InitStyles replaces the whole dictionary on a CSS
        /// change rather than editing it.
        /// </summary>
        private static Dictionary<string, Nortavex.DocumentServer.TextStyle> DefaultStyles;

        /// <summary>
        /// The "p" entry serves as the default; like any missing name it comes back null if the CSS
        /// does not define it.
        /// </summary>
        public static Nortavex.DocumentServer.TextStyle GetDefaultStyle()
        {
            return GetStyle("p");
        }

        /// <summary>
        /// Refreshes the cache first, so a style is never older than the registry CSS at the time
        /// of the call; an unknown name yields null rather than an exception.
        /// </summary>
        public static Nortavex.DocumentServer.TextStyle GetStyle(string name)
        {
            lock (lockobject)
            {
                InitStyles();

                if (DefaultStyles.ContainsKey(name))
                {
                    return DefaultStyles[name];
                }

                return null;
            }
        }

        /// <summary>
        /// Copies the values into a new list under the lock, so the caller's list stays stable when
        /// a later CSS change swaps in a new dictionary. The TextStyle objects themselves are
        /// shared, not copied.
        /// </summary>
        public static IEnumerable<Nortavex.DocumentServer.TextStyle> GetStyles()
        {
            lock (lockobject)
            {
                InitStyles();

                return new List<Nortavex.DocumentServer.TextStyle>(DefaultStyles.Values);
            }
        }

        /// <summary>
        /// Returns the raw CSS text that the cached styles were parsed from, refreshed from the
        /// registry first.
        /// </summary>
        public static string GetDefaultCss()
        {
            lock (lockobject)
            {
                InitStyles();
                return DefaultCss;
            }
        }

        /// <summary>
        /// Must run under lockobject. The registry entry is read on every call. Styles are parsed
        /// again only when its text changes, with the application's current font name and size
        /// passed to the parser. A change to the application font alone does not trigger a parse
        /// while the CSS text stays the same.
        /// </summary>
        private static void InitStyles()
        {
            string css = Portal.CurrentInstance.get_RegistryEntry("76f551b9-08a1-4ff2-abf2-38a861b6b6a3");

            // Only the hashes are compared: when the hash of the text matches the stored one, the
            // existing DefaultCss and DefaultStyles are kept as they are.
            if (css.GetHashCode() != DefaultCssHash)
            {
                DefaultCss = css;
                DefaultCssHash = css.GetHashCode();
                DefaultStyles = TextStyleFactory.ParseDefaultCss(css, Portal.CurrentInstance.Application.CurrentStyle.FontName, Portal.CurrentInstance.Application.CurrentStyle.FontSize);
            }
        }

        /// <summary>
        /// Copies the "p" style into the document's default character and paragraph properties.
        /// Callers run it after loading content, so text with no explicit formatting picks up the
        /// configured default look.
        /// </summary>
        private static void SetDefaultStyle(Document document)
        {
            Nortavex.DocumentServer.TextStyle textStyle = GetDefaultStyle();

            document.DefaultCharacterProperties.FontName = textStyle.FontName;
            document.DefaultCharacterProperties.FontSize = textStyle.FontSize;
            document.DefaultCharacterProperties.Bold = textStyle.Bold;
            document.DefaultCharacterProperties.Italic = textStyle.Italic;

            // Underline is only ever switched on; a style without underline leaves the document's
            // existing default untouched rather than clearing it.
            if (textStyle.Underline)
            {
                document.DefaultCharacterProperties.Underline = UnderlineType.Single;
            }

            document.DefaultCharacterProperties.ForeColor = textStyle.Color;
            document.DefaultCharacterProperties.BackColor = textStyle.BackColor;

            // The cast maps by numeric value, so TextStyle's alignment values must stay in the
            // same order as ParagraphAlignment's members.
            document.DefaultParagraphProperties.Alignment = (ParagraphAlignment)textStyle.TextAlign;
            // A style with no text indent gets a left indent of 0.
            document.DefaultParagraphProperties.LeftIndent = textStyle.TextIndent ?? 0;
        }

        /// <summary>
        /// Remove all the <script type="text/javascript"> tags in the html content string.
        /// </summary>
        public static string DeleteJavaScript(string html)
        {
            // create a Regex expression to search the java script
            Regex r = new Regex(@"<script type=""text/javascript"">(.*?)</script>", RegexOptions.Singleline);
            // remove all the java script markup string in the html content
            return r.Replace(html, "");
        }

        /// <summary>
        /// Full HTML document with images embedded in the markup and no pictures dictionary.
        /// </summary>
        public static string ConvertToHtml(string content)
        {
            return ConvertToHtml(content, null, false);
        }

        /// <summary>
        /// Same as the four-argument overload with no pictures dictionary.
        /// </summary>
        public static string ConvertToHtml(string content, string imgPath, bool asFragment)
        {
            return ConvertToHtml(content, imgPath, asFragment, null);            
        }

        /// <summary>
        /// Null or empty input comes back unchanged. BW2 HTML is first turned into RTF. The content
        /// is loaded as RTF, HTML or plain text and exported as HTML, either as a whole document or
        /// as a div fragment. Images are either embedded in the output or written as files under
        /// imgPath.
        /// </summary>
        public static string ConvertToHtml(string content, string imgPath, bool asFragment, Dictionary<string, byte[]> pictures)
        {
            if (string.IsNullOrEmpty(content))
            {
                return content;
            }

            // A null or empty dictionary counts as having no pictures, so no stream provider is
            // registered.
            bool picturesExist = pictures != null && pictures.Count > 0;
            // With no imgPath the images are embedded in the HTML through InlineImagesUriProvider;
            // otherwise SaveImagesToFilesUriProvider writes them under imgPath.
            bool inlinePictures = string.IsNullOrEmpty(imgPath);

            // Shortcut for input that needs no changes. For example, "<html>…" with imgPath null,
            // no pictures and asFragment false is returned as given without being loaded. A
            // fragment such as "<p>x</p>" still goes through the round trip.
            if (inlinePictures && !picturesExist && !asFragment && IsHtml(content))
            {
                return content;
            }

            // The BW2 check comes first, so converted BW2 content then takes the RTF branch below
            // and gets the default style applied.
            if (IsBW2Html(content))
            {
                content = ConvertBW2HtmlToRtf(content);
            }

            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                // Images are loaded while HtmlText is being assigned instead of later in the
                // background, so they are already in the document when GetHtmlText exports it.
                richEdit.Options.Import.Html.AsyncImageLoading = false;

                DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                // The provider is registered on this server's stream service before any HTML is
                // loaded, so the importer can get image streams from the pictures dictionary while
                // it parses.
                if (picturesExist)
                {
                    uriStreamService = richEdit.GetService<DevExpress.Office.Services.IUriStreamService>();
                    uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                    uriStreamService.RegisterProvider(uriStreamProvider);
                }

                try
                {
                    // Only RTF input gets SetDefaultStyle. HTML keeps its own styling, and plain
                    // text is loaded through the Text property.
                    if (IsRtf(content))
                    {
                        richEdit.RtfText = content;
                        SetDefaultStyle(richEdit.Document);
                    }
                    else if (IsHtmlOrHtmlFragment(content))
                    {
                        richEdit.HtmlText = content;
                    }
                    else
                    {
                        richEdit.Text = content;
                    }

                    // For fragments the CSS is written inline, the default character properties
                    // are left out of the CSS, and export starts at the body tag, so the output
                    // carries no head section.
                    DevExpress.XtraRichEdit.Export.HtmlDocumentExporterOptions options = new DevExpress.XtraRichEdit.Export.HtmlDocumentExporterOptions();

                    if (asFragment)
                    {
                        options.CssPropertiesExportType = DevExpress.XtraRichEdit.Export.Html.CssPropertiesExportType.Inline;
                        options.DefaultCharacterPropertiesExportToCss = false;
                        options.ExportRootTag = DevExpress.XtraRichEdit.Export.Html.ExportRootTag.Body;
                    }

                    // Image data goes into the markup only in inline mode; otherwise the
                    // file-based URI provider supplies references.
                    options.EmbedImages = inlinePictures;

                    content = richEdit.Document.GetHtmlText(richEdit.Document.Range, inlinePictures
                        ? (DevExpress.Office.Services.IUriProvider)new InlineImagesUriProvider()
                        : new SaveImagesToFilesUriProvider(imgPath, true), options);

                }
                finally
                {
                    // Runs even when loading or export throws, so the provider is never left
                    // registered on the server.
                    if (uriStreamService != null)
                    {
                        uriStreamService.UnregisterProvider(uriStreamProvider);
                    }
                }
                
                // Turns the exported body into a div so the fragment can be placed inside another
                // page. For example, '<body style="x">abc</body>' becomes '<div>abc</div>', with
                // any attributes of the body tag dropped.
                if (asFragment)
                {
                    content = System.Text.RegularExpressions.Regex.Replace(content, @"<body[^>]*>", "<div>");
                    content = content.Replace("</body>", "</div>");
                }
            }

            return content;
        }

        /// <summary>
        /// Inline pictures stay allowed on import.
        /// </summary>
        public static string ConvertHtmlToPlainText(string content)
        {
            return ConvertHtmlToPlainText(content, true);
        }

        /// <summary>
        /// Always loads the content as HTML, whatever its format, and returns the server's plain
        /// text. When inline pictures are not allowed they are disabled as a document capability
        /// before loading, so they are dropped on import.
        /// </summary>
        public static string ConvertHtmlToPlainText(string content, bool inlinePicturesAllowed)
        {
            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                if (!inlinePicturesAllowed)
                {
                    richEdit.Options.DocumentCapabilities.InlinePictures = DevExpress.XtraRichEdit.DocumentCapability.Disabled;
                }

                richEdit.HtmlText = content;

                return richEdit.Text;
            }
        }
        
        /// <summary>
        /// Forwards with no pictures dictionary, so image references in the HTML get no stream
        /// provider.
        /// </summary>
        [Obsolete("Method is deprecated. It does not work with embedded pictures. Please use ConvertHtmlToRtf(string, Dictionary<string, byte[]>) instead.")]
        public static string ConvertHtmlToRtf(string content)
        {
            return ConvertHtmlToRtf(content, null);
        }
        
        /// <summary>
        /// Null or empty input returns null, unlike ConvertToHtml, which returns the input
        /// unchanged. The HTML is loaded with synchronous images and an optional picture provider,
        /// then read back as RTF.
        /// </summary>
        public static string ConvertHtmlToRtf(string content, Dictionary<string, byte[]> pictures)
        {
            if (content == null || content.Length == 0)
            {
                return null;
            }            

            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                richEdit.Options.Import.Html.AsyncImageLoading = false;

                DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                if (pictures != null && pictures.Count > 0)
                {
                    uriStreamService = richEdit.GetService<DevExpress.Office.Services.IUriStreamService>();
                    uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                    uriStreamService.RegisterProvider(uriStreamProvider);
                }

                try
                {
                    richEdit.HtmlText = content;
                    // The RTF is read inside the try block, so the finally block unregisters the
                    // provider only after the export has finished.
                    return richEdit.RtfText;    
                }
                finally
                {
                    if (uriStreamService != null)
                    {
                        uriStreamService.UnregisterProvider(uriStreamProvider);
                    }                    
                }                
            }
        }        
        
        /// <summary>
        /// Loads RTF or HTML and returns the business-item links among the document's hyperlinks.
        /// Content in any other format leaves the document empty, which gives an empty list.
        /// </summary>
        public static IEnumerable<BusinessItemLink> GetBusinessItemLinks(string content)
        {
            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                if (IsRtf(content))
                {
                    richEdit.RtfText = content;
                }
                else if (IsHtmlOrHtmlFragment(content))
                {
                    richEdit.HtmlText = content;
                }

                // ToList runs the query inside the using block; a lazy sequence would walk the
                // hyperlinks after the server had been disposed.
                return richEdit.Document.Hyperlinks
                    .Where(link => BusinessItemLink.IsBusinessItemLinkUri(link.NavigateUri))
                    .Select(link => BusinessItemLink.Parse(link.NavigateUri))
                    .ToList();
            }
        }

        /// <summary>
        /// this is for the wpm/bw2's new document save style
        /// </summary>
        public static string ConvertBW2HtmlToRtf(string content)
        {
            // A WinForms RichTextBox serves as the target of the BW2 browser converter, and its
            // Rtf property is read back afterwards.
            RichTextBox rtb = new RichTextBox();
            Dictionary<int, object> pic2Link = null;
            OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Rtf4CopyPaste(content, rtb, new CssStyle(""), ref pic2Link);
            content = rtb.Rtf;
            // Matches "picwgoal", any characters, a backslash, "pichgoal", more characters on the
            // same line, then a whitespace character. The dot does not match newlines here, and
            // the greedy .* runs as far as the last whitespace on that line.
            string pattern = "picwgoal.*\\\\pichgoal.*\\s";
            foreach (Match m in Regex.Matches(content, pattern, RegexOptions.IgnoreCase))
            {
                // Example: "picwgoal1200\pichgoal800 " is trimmed to "picwgoal1200\pichgoal800".
                // Skipping the 8 characters of "picwgoal" up to the first "\p" gives w = "1200".
                // Skipping the 9 characters of "\pichgoal" after the first backslash gives h =
                // "800".
                string pictureSetting = m.Value.Trim();
                string w = pictureSetting.Substring(8, pictureSetting.IndexOf("\\p") - 8);
                string h = pictureSetting.Substring(pictureSetting.IndexOf("\\") + 9);
                // Adds picw and pich keywords with the same numbers in front of the goal keywords,
                // so the example becomes "picw1200\pich800\picwgoal1200\pichgoal800". The
                // backslash that stood before "picwgoal" now stands before "picw".
                content = content.Replace(pictureSetting, "picw" + w + "\\pich" + h + "\\" + pictureSetting);
            }

            return content;
        }

        /// <summary>
        /// BW2 HTML goes through RTF to plain text; hyperlink targets are not expanded.
        /// </summary>
        public static string ConvertBW2HtmlToPlainText(string content)
        {
            content = ConvertBW2HtmlToRtf(content);
            return ConvertRtfToPlainText(content, false);
        }

        /// <summary>
        /// Only accepts RTF; null or empty input comes back unchanged. With expandHyperLinks each
        /// link's text is followed by its target in parentheses. For example, a link shown as
        /// "Report" becomes "Report (" + NavigateUri + ")" in the plain text.
        /// </summary>
        public static string ConvertRtfToPlainText(string content, bool expandHyperLinks = false)
        {
            if (string.IsNullOrEmpty(content))
            {
                return content;
            }
            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                richEdit.RtfText = content;
                if (expandHyperLinks)
                {
                    Document document = richEdit.Document;
                    foreach (DevExpress.XtraRichEdit.API.Native.Hyperlink link in document.Hyperlinks)
                    {
                        // Each replacement is bracketed by its own BeginUpdate and EndUpdate pair
                        // on the document.
                        document.BeginUpdate();
                        document.Replace(link.Range, document.GetText(link.Range) + " (" + link.NavigateUri + ")");
                        document.EndUpdate();
                    }
                }
                return richEdit.Text;
            }
        }

        /// <summary>
        /// Loads the text through the Text property and exports it, so the RTF carries the server's
        /// default formatting and no styling of its own.
        /// </summary>
        public static string ConvertPlainTextToRtf(string content)
        {
            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                richEdit.Text = content;
                return richEdit.RtfText;
            }
        }
        /// <summary>
        /// this is for the wpm/bw2's original sharefile/browser save style
        /// </summary>
        public static bool IsBW2Html(string content)
        {
            // Null or empty is false before the BW2 browser's own check runs.
            return !string.IsNullOrEmpty(content) && OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(content);
        }

        public static bool IsRtf(string content)
        {
            // The marker must be the very first characters; unlike the HTML checks, no leading
            // whitespace is skipped, so " {\rtf1…" is not treated as RTF.
            return !string.IsNullOrEmpty(content) && content.StartsWith(@"{\rtf");
        }

        public static bool IsHtml(string content)
        {
            // True only for a whole HTML document: after any leading whitespace it must open with
            // "<html", "<!doctype" or the content-type meta tag, compared without regard to case.
            return StartsWithAny(content, HtmlDocumentStartStrings);
        }

        /// <summary>
        /// Broader than IsHtml. It accepts the document starts plus bare div, span and p openings,
        /// or any occurrence of "&lt;br&gt;", "&lt;br/&gt;" or "&lt;span " anywhere in the text.
        /// For example, "Hello&lt;br&gt;world" is true, but "&lt;p class=x&gt;text" is false
        /// because "&lt;p&gt;" and "&lt;p style" do not match.
        /// </summary>
        public static bool IsHtmlOrHtmlFragment(string content)
        {
            if (StartsWithAny(content, HtmlDocumentOrFragmentStartStrings))
            {
                return true;
            }

            foreach (string contains in HtmlDocumentOrFragmentStrings)
            {
                if (content.IndexOf(contains, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Skips leading whitespace, then tests each candidate at that offset without regard to
        /// case. Null, empty or all-whitespace content gives false. Example: "  &lt;HTML&gt;" has
        /// skipFrom 2; "&lt;html" has length 5, 2 + 5 ≤ 8, and the match at index 2 gives true.
        /// </summary>
        private static bool StartsWithAny(string content, IEnumerable<string> startStrings)
        {
            if (string.IsNullOrEmpty(content))
            {
                return false;
            }

            int skipFrom = 0;

            while (skipFrom < content.Length && char.IsWhiteSpace(content[skipFrom]))
            {
                skipFrom++;
            }

            foreach (string startString in startStrings)
            {
                // The length check keeps IndexOf within the string. Passing the candidate's length
                // as the count limits the search to exactly that window, so the result equals
                // skipFrom only when the text there matches.
                if (skipFrom + startString.Length <= content.Length && content.IndexOf(startString, skipFrom, startString.Length, StringComparison.InvariantCultureIgnoreCase) == skipFrom)
                {
                    return true;
                }
            }

            return false;
        }

        public static bool IsPicturesExist(string content)
        {
            // True when the text has an img tag with a double-quoted src. The lazy patterns do not
            // cross line breaks, so the tag and its src must sit on one line, and single-quoted
            // sources are not counted.
            return Regex.Matches(content, @"<img.*?src=""" + @".*?""", RegexOptions.IgnoreCase).Count > 0;
        }

        /// <summary>
        /// Joins HTML fragments in array order, each after a new paragraph, and exports the result
        /// as one HTML document. A null or empty array gives null.
        /// </summary>
        public static string MergeHtmlContent(string[] content, Dictionary<string, byte[]> pictures = null)
        {
            string result = null;

            if (content != null && content.Length > 0)
            {
                using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
                {
                    richEditDocumentServer.Options.Import.Html.AsyncImageLoading = false;

                    DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                    DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                    if (pictures != null && pictures.Count > 0)
                    {
                        uriStreamService = richEditDocumentServer.GetService<DevExpress.Office.Services.IUriStreamService>();
                        uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                        uriStreamService.RegisterProvider(uriStreamProvider);
                    }

                    try
                    {
                        // The first fragment replaces the document, so its formatting sets the
                        // base that later fragments are appended to.
                        richEditDocumentServer.HtmlText = content[0];

                        for (int i = 1; i < content.Length; i++)
                        {
                            // Adds a paragraph before each later fragment, so every fragment after
                            // the first starts on its own paragraph.
                            richEditDocumentServer.Document.Paragraphs.Append();
                            richEditDocumentServer.Document.AppendHtmlText(content[i]);
                        }

                        // Exports with EmbeddedPictureUriProvider, which writes each image's
                        // source Uri instead of its data, so the merged HTML keeps referring to
                        // the same picture keys that came in.
                        result = richEditDocumentServer.Document.GetHtmlText(richEditDocumentServer.Document.Range, new EmbeddedPictureUriProvider());

                    }
                    finally
                    {
                        if (uriStreamService != null)
                        {
                            uriStreamService.UnregisterProvider(uriStreamProvider);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Bit flags that can be combined. InsertAtEnd is only tested in
        /// AddHtmlContentAfterBookmark; MergeHtmlContentAfterText falls back to the end whenever
        /// InsertAtStart is not set.
        /// </summary>
        [Flags]
        public enum MergeOptions
        {
            None = 0,
            InsertAtStart = 1,
            InsertAtEnd = 2,
            PrependEmptyParagraph = 4,
            AppendEmptyParagraph = 8
        }

        /// <summary>
        /// Loads content[0] and finds the insertion point after the first of textsToFind found as a
        /// whole word, or else at the start or end per options. It then inserts content[1..] there
        /// in order as new paragraphs and exports HTML. A null or empty array gives null.
        /// </summary>
        public static string MergeHtmlContentAfterText(string[] content, string[] textsToFind, MergeOptions options, Dictionary<string, byte[]> pictures)
        {
            string result = null;

            if (content != null && content.Length > 0)
            {
                using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
                {
                    richEditDocumentServer.Options.Import.Html.AsyncImageLoading = false;

                    DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                    DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                    if (pictures != null && pictures.Count > 0)
                    {
                        uriStreamService = richEditDocumentServer.GetService<DevExpress.Office.Services.IUriStreamService>();
                        uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                        uriStreamService.RegisterProvider(uriStreamProvider);
                    }

                    try
                    {
                        richEditDocumentServer.HtmlText = content[0];

                        // Copies the "p" style into the loaded document's defaults; because the
                        // inserts use MatchDestinationFormatting, this shapes how the merged
                        // fragments look.
                        SetDefaultStyle(richEditDocumentServer.Document);

                        // find a position for insert
                        DocumentPosition position = null;

                        // Search terms are tried in array order, and the first term with any match
                        // wins, even if a later term occurs earlier in the document. Null and
                        // empty terms are skipped.
                        foreach (string textToFind in textsToFind)
                        {
                            if (!string.IsNullOrEmpty(textToFind))
                            {
                                DocumentRange[] foundRanges = richEditDocumentServer.Document.FindAll(
                                    textToFind,
                                    DevExpress.XtraRichEdit.API.Native.SearchOptions.WholeWord);

                                if (foundRanges.Length > 0)
                                {
                                    // Inserts after the end of the first whole-word hit of that
                                    // term.
                                    position = foundRanges[0].End;
                                    break;
                                }
                            }
                        }

                        // if no text is found, the position is defined by MergeOptions
                        if (position == null)
                        {
                            // With no hit, InsertAtStart puts the fragments at the document start;
                            // any other combination, including None, puts them at the end.
                            if ((options & MergeOptions.InsertAtStart) > 0)
                            {
                                position = richEditDocumentServer.Document.Range.Start;
                            }
                            else
                            {
                                position = richEditDocumentServer.Document.Range.End;
                            }
                        }

                        // merging content
                        for (int i = 1; i < content.Length; i++)
                        {
                            // A new paragraph is inserted at the current position, and the
                            // fragment goes at the start of that paragraph.
                            Paragraph paragraph = richEditDocumentServer.Document.Paragraphs.Insert(position);

                            if ((options & MergeOptions.PrependEmptyParagraph) > 0)
                            {
                                // With PrependEmptyParagraph a second paragraph is inserted at the
                                // end of the first and becomes the target, leaving an extra
                                // paragraph break before the fragment.
                                paragraph = richEditDocumentServer.Document.Paragraphs.Insert(paragraph.Range.End);
                            }

                            // MatchDestinationFormatting makes the inserted HTML take on the
                            // formatting found at the insertion point.
                            DocumentRange inserted = richEditDocumentServer.Document.InsertHtmlText(paragraph.Range.Start, content[i], DevExpress.XtraRichEdit.API.Native.InsertOptions.MatchDestinationFormatting);
                            // The position moves to the end of what was just inserted, so with
                            // three entries content[1] and content[2] appear one after the other
                            // in array order rather than in reverse.
                            position = inserted.End;

                            // append empty paragraph
                            if ((options & MergeOptions.AppendEmptyParagraph) > 0)
                            {
                                // The next fragment goes after the empty paragraph added here, so
                                // each fragment is followed by its own blank paragraph.
                                paragraph = richEditDocumentServer.Document.Paragraphs.Insert(inserted.End);
                                position = paragraph.Range.End;
                            }
                        }

                        result = richEditDocumentServer.Document.GetHtmlText(richEditDocumentServer.Document.Range, new EmbeddedPictureUriProvider());

                    }
                    finally
                    {
                        if (uriStreamService != null)
                        {
                            uriStreamService.UnregisterProvider(uriStreamProvider);
                        }
                    }
                }
            }

            return result;
        }


        /// <summary>
        /// Adds specified html context after the bookmark.
        /// </summary>
        /// <param name="originalContent">Specifies original content.</param>
        /// <param name="bookmarkName">Specifies bookmark name.</param>
        /// <param name="contentToInsert">Specifies content to insert.</param>
        /// <param name="options">Specifies formatting options for inserted content</param>
        /// <returns>Html with added content.</returns>
        public static string AddHtmlContentAfterBookmark(string originalContent, string bookmarkName, string contentToInsert, MergeOptions options, Dictionary<string, byte[]> pictures)
        {
            // Null or empty original content is returned unchanged without loading anything.
            if (string.IsNullOrEmpty(originalContent))
            {
                return originalContent;
            }

            string result = null;

            using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
            {
                richEditDocumentServer.Options.Import.Html.AsyncImageLoading = false;

                DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                if (pictures != null && pictures.Count > 0)
                {
                    uriStreamService = richEditDocumentServer.GetService<DevExpress.Office.Services.IUriStreamService>();
                    uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                    uriStreamService.RegisterProvider(uriStreamProvider);
                }

                try
                {
                    // Loads the original HTML and applies the default style before looking for the
                    // bookmark, so the inserted content matches that style.
                    richEditDocumentServer.HtmlText = originalContent;
                    SetDefaultStyle(richEditDocumentServer.Document);

                    // finding a position for insert
                    DevExpress.XtraRichEdit.API.Native.DocumentPosition position = null;

                    // Bookmark names are compared without regard to case, and the first match in
                    // the collection's order is used; the content goes after that bookmark's
                    // range.
                    foreach (Bookmark bookmark in richEditDocumentServer.Document.Bookmarks)
                    {
                        if (string.Compare(bookmark.Name, bookmarkName, StringComparison.InvariantCultureIgnoreCase) == 0)
                        {
                            position = bookmark.Range.End;
                            break;
                        }
                    }

                    // With no matching bookmark, InsertAtStart takes priority over InsertAtEnd.
                    // With neither flag no position is set and nothing is inserted.
                    if (position == null)
                    {
                        if ((options & MergeOptions.InsertAtStart) > 0)
                        {
                            position = richEditDocumentServer.Document.Range.Start;
                        }
                        else if ((options & MergeOptions.InsertAtEnd) > 0)
                        {
                            position = richEditDocumentServer.Document.Range.End;
                        }
                    }

                    if (position != null)
                    {
                        // The same paragraph sequence as MergeHtmlContentAfterText: a new
                        // paragraph, an optional extra one before, the fragment, and an optional
                        // empty one after.
                        Paragraph paragraphToInsert = richEditDocumentServer.Document.Paragraphs.Insert(position);

                        if ((options & MergeOptions.PrependEmptyParagraph) > 0)
                        {
                            paragraphToInsert = richEditDocumentServer.Document.Paragraphs.Insert(paragraphToInsert.Range.End);
                        }

                        DocumentRange inserted = richEditDocumentServer.Document.InsertHtmlText(paragraphToInsert.Range.Start, contentToInsert, DevExpress.XtraRichEdit.API.Native.InsertOptions.MatchDestinationFormatting);

                        if ((options & MergeOptions.AppendEmptyParagraph) > 0)
                        {
                            paragraphToInsert = richEditDocumentServer.Document.Paragraphs.Insert(inserted.End);
                        }

                        // Only the changed document is exported again; the unchanged case below
                        // skips export altogether.
                        result = richEditDocumentServer.Document.GetHtmlText(richEditDocumentServer.Document.Range, new EmbeddedPictureUriProvider());
                    }
                    else
                    {
                        // Returns the caller's original string as it was, not a re-exported copy,
                        // so the markup is left exactly as given.
                        result = originalContent;
                    }

                }
                finally
                {
                    if (uriStreamService != null)
                    {
                        uriStreamService.UnregisterProvider(uriStreamProvider);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Defines formatting options that describe which formatting will be used 
        /// for content between bookmarks.
        /// </summary>
        public enum FormattingOptions
        {
            /// <summary>
            /// Use formatting specified in source document.
            /// </summary>
            KeepSourceFormatting,
            /// <summary>
            /// Use format of text before bookmark as default format for content between bookmarks.
            /// </summary>
            MatchDestinationFormatting,
        }

        /// <summary>
        /// Merges(replaces) specifies content between bookmarks with new content.
        /// </summary>
        /// <param name="originalcontent">Specifies original content.</param>
        /// <param name="startBookmarkName">Specifies name of the bookmark to start replacement.</param>
        /// <param name="endBookmarkName">Specifies name of the bookmark to end replacement.</param>
        /// <param name="contentToInsert">Specifies content to insert.</param>
        /// <param name="formattingOptions">Specifies formatting options for inserted content.</param>
        /// <returns>Updated html content.</returns>
        public static string MergeHtmlContentBetweenBookmarks(string originalcontent, string startBookmarkName, string endBookmarkName, string contentToInsert, FormattingOptions formattingOptions, Dictionary<string, byte[]> pictures)
        {
            // Null original content gives null. When both bookmarks are found, the text between
            // them is replaced, the bookmarks are recreated around the new text, and with
            // MatchDestinationFormatting the old character formatting is reapplied to it. The
            // document is exported again in every case.
            string result = null;

            if (originalcontent != null)
            {
                using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
                {
                    richEditDocumentServer.Options.Import.Html.AsyncImageLoading = false;

                    DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                    DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                    if (pictures != null && pictures.Count > 0)
                    {
                        uriStreamService = richEditDocumentServer.GetService<DevExpress.Office.Services.IUriStreamService>();
                        uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                        uriStreamService.RegisterProvider(uriStreamProvider);
                    }

                    try
                    {
                        richEditDocumentServer.HtmlText = originalcontent;

                        // search bookmarks for replacing
                        int startBookmarkIndex = -1;
                        int endBookmarkIndex = -1;

                        // Stops once both are found. Because of the else-if, a single bookmark
                        // cannot fill both slots: with equal start and end names, the first match
                        // becomes the start and the second the end.
                        for (int i = 0; i < richEditDocumentServer.Document.Bookmarks.Count && (startBookmarkIndex == -1 || endBookmarkIndex == -1); i++)
                        {
                            string name = richEditDocumentServer.Document.Bookmarks[i].Name;

                            if (startBookmarkIndex == -1 && name.Equals(startBookmarkName, StringComparison.InvariantCultureIgnoreCase))
                            {
                                startBookmarkIndex = i;
                            }
                            else if (endBookmarkIndex == -1 && name.Equals(endBookmarkName, StringComparison.InvariantCultureIgnoreCase))
                            {
                                endBookmarkIndex = i;
                            }
                        }

                        // If either bookmark is missing, nothing is changed, but the document is
                        // still exported again below.
                        if (startBookmarkIndex != -1 && endBookmarkIndex != -1)
                        {
                            Bookmark startBookmark = richEditDocumentServer.Document.Bookmarks[startBookmarkIndex];
                            Bookmark endBookmark = richEditDocumentServer.Document.Bookmarks[endBookmarkIndex];

                            // Create range of content insertion
                            DocumentRange docRange = richEditDocumentServer.Document.CreateRange(startBookmark.Range.End, endBookmark.Range.Start.ToInt() - startBookmark.Range.End.ToInt());

                            // Setting formatting for inserted content
                            bool? allCaps = null;
                            System.Drawing.Color? backColor = null;
                            bool? bold = null;
                            string fontName = null;
                            float? fontSize = null;
                            System.Drawing.Color? foreColor = null;
                            bool? hidden = null;
                            bool? italic = null;
                            DevExpress.XtraRichEdit.Model.LangInfo? language = null;
                            bool? noProof = null;
                            DevExpress.XtraRichEdit.API.Native.StrikeoutType? strikeout = null;
                            DevExpress.XtraRichEdit.API.Native.CharacterStyle style = null;
                            bool? subscript = null;
                            bool? superscript = null;
                            DevExpress.XtraRichEdit.API.Native.UnderlineType? underline = null;
                            System.Drawing.Color? underlineColor = null;

                            if (formattingOptions == FormattingOptions.MatchDestinationFormatting)
                            {
                                // The old text's character formatting is read before the range is
                                // deleted, since afterwards there is nothing left to read it from.
                                CharacterProperties destFormatting = richEditDocumentServer.Document.BeginUpdateCharacters(docRange);
                                style = destFormatting.Style;
                                allCaps = destFormatting.AllCaps;
                                backColor = destFormatting.BackColor;
                                bold = destFormatting.Bold;
                                fontName = destFormatting.FontName;
                                fontSize = destFormatting.FontSize;
                                foreColor = destFormatting.ForeColor;
                                hidden = destFormatting.Hidden;
                                italic = destFormatting.Italic;
                                language = destFormatting.Language;
                                noProof = destFormatting.NoProof;
                                strikeout = destFormatting.Strikeout;
                                subscript = destFormatting.Subscript;
                                superscript = destFormatting.Superscript;
                                underline = destFormatting.Underline;
                                underlineColor = destFormatting.UnderlineColor;
                                richEditDocumentServer.Document.EndUpdateCharacters(destFormatting);
                            }

                            // Delete existing content
                            richEditDocumentServer.Document.Delete(docRange);

                            // The position is taken from the start bookmark after deletion, where
                            // the removed text used to begin, and is kept after the bookmark
                            // itself is removed.
                            DocumentPosition pos = startBookmark.Range.End;                            

                            // Delete bookmarks
                            richEditDocumentServer.Document.Bookmarks.Remove(startBookmark);
                            richEditDocumentServer.Document.Bookmarks.Remove(endBookmark);

                            // Insert new content
                            DocumentRange insertedRange = richEditDocumentServer.Document.InsertHtmlText(pos, contentToInsert, DevExpress.XtraRichEdit.API.Native.InsertOptions.MatchDestinationFormatting);

                            // Create new bookmarks
                            richEditDocumentServer.Document.Bookmarks.Create(insertedRange.Start, 0, startBookmarkName);
                            richEditDocumentServer.Document.Bookmarks.Create(insertedRange.End, 0, endBookmarkName);

                            if (formattingOptions == FormattingOptions.MatchDestinationFormatting)
                            {
                                // The captured values are written over the whole inserted range,
                                // overriding the formatting carried in by contentToInsert,
                                // including properties whose captured value was null.
                                CharacterProperties newContentFormatting = richEditDocumentServer.Document.BeginUpdateCharacters(insertedRange);
                                newContentFormatting.Style = style;
                                newContentFormatting.AllCaps = allCaps;
                                newContentFormatting.BackColor = backColor;
                                newContentFormatting.Bold = bold;
                                newContentFormatting.FontName = fontName;
                                newContentFormatting.FontSize = fontSize;
                                newContentFormatting.ForeColor = foreColor;
                                newContentFormatting.Hidden = hidden;
                                newContentFormatting.Italic = italic;
                                newContentFormatting.Language = language;
                                newContentFormatting.NoProof = noProof;
                                newContentFormatting.Strikeout = strikeout;
                                newContentFormatting.Subscript = subscript;
                                newContentFormatting.Superscript = superscript;
                                newContentFormatting.Underline = underline;
                                newContentFormatting.UnderlineColor = underlineColor;
                                richEditDocumentServer.Document.EndUpdateCharacters(newContentFormatting);
                            }
                        }

                        // Runs whether or not a replacement happened, so the output is always
                        // re-exported HTML when the input was not null.
                        result = richEditDocumentServer.Document.GetHtmlText(richEditDocumentServer.Document.Range, new EmbeddedPictureUriProvider());
                    }
                    finally
                    {
                        if (uriStreamService != null)
                        {
                            uriStreamService.UnregisterProvider(uriStreamProvider);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Removes every bookmark whose name matches any of BookmarkNames, without regard to case,
        /// and returns the re-exported HTML; the text the bookmarks marked stays in place. Null
        /// original content gives null.
        /// </summary>
        public static string HtmlContentRemoveBookmarks(string originalcontent, string[] BookmarkNames, Dictionary<string, byte[]> pictures)
        {
            string result = null;

            if (originalcontent != null)
            {
                using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
                {
                    richEditDocumentServer.Options.Import.Html.AsyncImageLoading = false;

                    DevExpress.Office.Services.IUriStreamService uriStreamService = null;
                    DevExpress.Office.Services.IUriStreamProvider uriStreamProvider = null;

                    if (pictures != null && pictures.Count > 0)
                    {
                        uriStreamService = richEditDocumentServer.GetService<DevExpress.Office.Services.IUriStreamService>();
                        uriStreamProvider = new EmbeddedPictureUriStreamProvider(pictures);
                        uriStreamService.RegisterProvider(uriStreamProvider);
                    }

                    try
                    {
                        richEditDocumentServer.HtmlText = originalcontent;

                        // search bookmarks for remove
                        List<Bookmark> listBookmarkRemove = new List<Bookmark>();

                        for (int i = 0; i < richEditDocumentServer.Document.Bookmarks.Count; i++)
                        {
                            string name = richEditDocumentServer.Document.Bookmarks[i].Name;

                            for (int j = 0; j < BookmarkNames.Length; j++)
                            {
                                if (name.Equals(BookmarkNames[j], StringComparison.InvariantCultureIgnoreCase))
                                {
                                    listBookmarkRemove.Add(richEditDocumentServer.Document.Bookmarks[i]);
                                }
                            }
                        }

                        foreach (Bookmark bookmark in listBookmarkRemove)
                        {
                            richEditDocumentServer.Document.Bookmarks.Remove(bookmark);
                        }

                        result = richEditDocumentServer.Document.GetHtmlText(richEditDocumentServer.Document.Range, new EmbeddedPictureUriProvider());
                    }
                    finally
                    {
                        if (uriStreamService != null)
                        {
                            uriStreamService.UnregisterProvider(uriStreamProvider);
                        }
                    }
                }
            }

            return result;
        }
        
        /// <summary>
        /// Puts RTF and plain text versions on the clipboard. Full HTML documents are tried first,
        /// then BW2 HTML, then RTF. Any other input, including HTML fragments, yields an empty data
        /// object. WinForms clipboard calls need an STA thread.
        /// </summary>
        public static void CopyToClipboard(string text)
        {
            DataObject dataObject = new DataObject();

            if (IsHtml(text))
            {
                // Uses the single-argument overload, so images referenced from the HTML are not
                // supplied a picture dictionary.
                dataObject.SetData(DataFormats.Rtf, ConvertHtmlToRtf(text));
                dataObject.SetData(DataFormats.Text, ConvertHtmlToPlainText(text));
            }
            else if (IsBW2Html(text))
            {
                dataObject.SetData(DataFormats.Rtf, ConvertBW2HtmlToRtf(text));
                dataObject.SetData(DataFormats.Text, ConvertBW2HtmlToPlainText(text));
            }
            else if (IsRtf(text))
            {
                dataObject.SetData(DataFormats.Rtf, text);
                dataObject.SetData(DataFormats.Text, ConvertRtfToPlainText(text, false));
            }

            Clipboard.SetDataObject(dataObject);
        }

        /// <summary>
        /// Moves inline data-URI images out of the HTML. The images are written to a private temp
        /// folder during export, their bytes are collected into the caller's pictures dictionary,
        /// and the folder is cleared again. The returned HTML refers to the images by the URIs the
        /// file provider produced.
        /// </summary>
        public static string ExtractInlinePictures(string html, Dictionary<string, byte[]> pictures)
        {
            if (string.IsNullOrEmpty(html))
            {
                return html;
            }

            // If there is no inline pictures in html, then no need to convert
            if (Regex.Matches(html, @"<img.*?src=""data.*?""", RegexOptions.IgnoreCase).Count == 0)
            {
                return html;
            }

            string result = string.Empty;

            // A new GUID subfolder under the portal temp path, so concurrent calls never share or
            // clear each other's files.
            string tempDirectory = Path.Combine(Portal.CurrentInstance.TempPath, Guid.NewGuid().ToString());

            using (RichEditDocumentServer richEdit = new RichEditDocumentServer())
            {
                richEdit.HtmlText = html;

                SaveImagesToFilesUriProvider uriProvider = new SaveImagesToFilesUriProvider(tempDirectory, true);

                // The export writes each image to the temp folder and returns HTML that refers to
                // the images through the URIs the provider creates.
                result = richEdit.Document.GetHtmlText(richEdit.Document.Range, uriProvider);

                foreach (var image in uriProvider.GetImages())
                {
                    // Keys already in the dictionary keep their existing bytes; only new keys are
                    // added.
                    if (!pictures.ContainsKey(image.Key))
                    {
                        pictures.Add(image.Key, image.Value);
                    }
                }
            }

            // The files are only needed during export; the images have already been read into the
            // dictionary, so the folder is cleared here.
            Utils.ClearDir(tempDirectory, true);

            return result;
        }

        /// <summary>
        /// Joins RTF entries, and plain text entries appended as text, into one RTF document. Null
        /// or empty input gives null, and a single entry is returned as is, even if empty, because
        /// filtering only starts once there are at least two entries.
        /// </summary>
        public static string MergeRtfContent(string[] content, bool appendParagraph, bool skipEmptyEntries)
        {
            if (content == null || content.Length == 0)
            {
                return null;
            }

            if (content.Length == 1)
            {
                return content[0];
            }

            // Example: ["{\rtf1 A}", "  ", "B"] loses the whitespace entry first; RTF entries
            // whose documents turn out empty are then dropped as well.
            if (skipEmptyEntries)
            {
                content = content.Where(x => !string.IsNullOrWhiteSpace(x)).ToArray();

                if (content.Where(x => IsRtf(x)).Any())
                {
                    // One server is reused for every emptiness check. The Where lambda runs inside
                    // ToArray, while the server is still alive.
                    using(var rtf = new RichEditDocumentServer())
                    {
                        content = content.Where(x =>
                        {
                            if (!IsRtf(x)) { return true; }
                            rtf.Document.RtfText = x;
                            return !rtf.Document.IsEmpty;
                        }).ToArray();
                    }
                }
            }

            // After filtering, zero entries give null and one entry is returned without being
            // re-encoded.
            if (content.Length == 0)
            {
                return null;
            }

            if (content.Length == 1)
            {
                return content[0];
            }

            using (RichEditDocumentServer ms = new RichEditDocumentServer())
            {
                // The first entry is loaded as RTF and becomes the base that the others are
                // appended to.
                ms.Document.RtfText = content[0];

                for (int i = 1; i < content.Length; i++)
                {
                    if (appendParagraph)
                    {
                        // With appendParagraph each later entry starts on a new paragraph; without
                        // it, the entry continues the previous paragraph.
                        ms.Document.Paragraphs.Append();
                    }

                    if (IsRtf(content[i]))
                    {
                        // Each RTF entry keeps its own formatting. The trailing empty paragraph is
                        // then removed so the next entry does not follow a blank line.
                        ms.Document.AppendRtfText(content[i], DevExpress.XtraRichEdit.API.Native.InsertOptions.KeepSourceFormatting);
                        RemoveLastEmptyParagraph(ms.Document);
                    }
                    else
                    {
                        // Non-RTF entries are added as plain text and take the formatting at the
                        // document end.
                        ms.Document.AppendText(content[i]);
                    }
                }

                return ms.RtfText;
            }
        }

        /// <summary>
        /// Removes the last paragraph when it holds at most its paragraph mark. The delete starts
        /// one character earlier and has the paragraph's length, so it removes the preceding
        /// paragraph mark along with the style carried by the empty paragraph. For example, a last
        /// paragraph at 20 with length 1 deletes position 19.
        /// </summary>
        private static void RemoveLastEmptyParagraph(Document document)
        {
            if (document.Paragraphs.Count == 0)
            {
                return;
            }

            DocumentRange range = document.Paragraphs[document.Paragraphs.Count - 1].Range;

            if (range.Length <= 1)
            {
                // Remove last paragraph with style info
                document.Delete(document.CreateRange(range.Start.ToInt() - 1, range.Length));
            }
        }

        /// <summary>
        /// Picks a converter by format in this order: RTF, HTML or fragment, BW2, and otherwise
        /// returns the text unchanged. Null or empty gives null. BW2 text that also matches the
        /// HTML fragment patterns takes the HTML path.
        /// </summary>
        public static string ConvertToPlainText(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return null;
            }

            if (IsRtf(text))
            {
                // Hyperlink targets are not expanded here.
                return ConvertRtfToPlainText(text);
            }

            if (IsHtmlOrHtmlFragment(text))
            {
                return ConvertHtmlToPlainText(text);
            }

            if (IsBW2Html(text))
            {
                return OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Text(text);
            }

            return text;
        }

        /// <summary>
        /// All three lists are compared without regard to case; the start strings are tested after
        /// leading whitespace is skipped.
        /// </summary>
        private static readonly string[] HtmlDocumentStartStrings = new[] { "<html", "<!doctype", "<meta http-equiv=\"content-type\" content=\"text/html" };
        /// <summary>
        /// Bare "&lt;p&gt;" and "&lt;p style" are listed separately, so a p tag with other
        /// attributes, such as "&lt;p class", does not count at the start.
        /// </summary>
        private static readonly string[] HtmlDocumentOrFragmentStartStrings = new[] { "<html", "<!doctype", "<div>", "<span>", "<span style", "<p>", "<p style" };
        /// <summary>
        /// These count anywhere in the text, not only at the start.
        /// </summary>
        private static readonly string[] HtmlDocumentOrFragmentStrings = new[] { "<br>", "<br/>", "<span " };
        private static System.Diagnostics.TraceSource tsControls = new System.Diagnostics.TraceSource("Client.Controls");

        /// <summary>
        /// Export-side URI provider that writes no CSS files and refers to images by their source
        /// Uri instead of writing out image data.
        /// </summary>
        private class EmbeddedPictureUriProvider : DevExpress.Office.Services.IUriProvider
        {
            /// <summary>
            /// An empty CSS URI keeps a separate stylesheet out of the export.
            /// </summary>
            public string CreateCssUri(string rootUri, string styleText, string relativeUri)
            {
                return string.Empty;
            }

            /// <summary>
            /// A source Uri under "Temp_files" is reduced to "Temp_files" plus the file name,
            /// dropping any subfolders; for example, "Temp_files/sub/pic1.png" becomes
            /// "Temp_files\pic1.png" on Windows. Any other Uri, including null or empty, is passed
            /// through unchanged.
            /// </summary>
            public string CreateImageUri(string rootUri, DevExpress.Office.Utils.OfficeImage image, string relativeUri)
            {
                string uri = string.Empty;

                try
                {
                    if (!string.IsNullOrEmpty(image.Uri) && image.Uri.StartsWith("Temp_files"))
                    {
                        uri = Path.GetFileName(image.Uri);
                        uri = Path.Combine("Temp_files", uri);
                    }
                    else
                    {
                        uri = image.Uri;
                    }
                }
                catch 
                {
                    uri = string.Empty;
                }

                return uri;
            }
        }
    }
}
