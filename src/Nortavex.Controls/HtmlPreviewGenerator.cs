/*
 * Builds an HTML preview of a DataSource by laying it out as a borderless two-column table in a
 * DevExpress RichEditDocumentServer and exporting that document. Generate sizes the table from the
 * displayed rows, and FormatCells merges and underlines cells. Then the header, subheader and each
 * displayed row are inserted, with AddRow choosing plain text, RTF, HTML or hyperlink insertion by
 * the row's runtime type. Images met during export are written under the temp directory by
 * SaveImagesToFilesUriProvider and read back into the result. FormatCells and Generate walk the
 * rows with the same IsDisplayed filter, so their table indices must stay in step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DevExpress.XtraRichEdit;
using DevExpress.Office.Services;
using Nortavex.DocumentServer;
using System.Drawing;

namespace Nortavex.Controls
{
    /// <summary>
    /// Generated a HTML preview of provided data using the DevExpress renderer
    /// </summary>
    public class HtmlPreviewGenerator : IDisposable
    {
        /// <summary>
        /// Fixed table rows: index 0 holds the header and index 1 the subheader, and FormatCells
        /// merges both across the two columns.
        /// </summary>
        private const int HeaderRowIndex = 0;
        private const int SubheaderRowIndex = 1;

        /// <summary>
        /// Character formatting that AddHeader applies to the header cell; the constructor's
        /// defaults are the default-style font, 12 pt, black and bold.
        /// </summary>
        public Color HeaderForeColor;
        public String HeaderFontName;
        public int HeaderFontSize;
        public bool HeaderBold;

        /// <summary>
        /// Formatting for the subheader text, applied by AddSubheader; the defaults are the
        /// default-style font, 10 pt, gray and bold.
        /// </summary>
        public Color SubHeaderForeColor;
        public String SubHeaderFontName;
        public int SubHeaderFontSize;
        public bool SubHeaderBold;

        /// <summary>
        /// Formatting for row captions, which AddCaption writes into column 0; the defaults are the
        /// default-style font, 10 pt, gray and bold.
        /// </summary>
        public Color RowCaptionForeColor;
        public String RowCaptionFontName;
        public int RowCaptionFontSize;
        public bool RowCaptionBold;

        /// <summary>
        /// The HTML code gets saved there, along with embedded images
        /// </summary>
        private string tempPath;

        /// <summary>
        /// Created afresh on each Generate call and kept in a field, so the images it wrote during
        /// HTML export can be read back after the document server is disposed.
        /// </summary>
        private SaveImagesToFilesUriProvider uriProvider;

        /// <summary>
        /// What portion of the document's width should the caption consume, in percets?
        /// </summary>
        public int CaptionWidthPercent;

        public HtmlPreviewGenerator(String tempPath)
        {
            this.tempPath = tempPath;

            // Creates tempPath only if it is missing; an existing directory keeps its contents.
            CreateTempDirectory();

            // set default style
            var style = FormattedTextConverter.GetDefaultStyle();

            HeaderFontName = style.FontName;
            HeaderFontSize = 12;
            HeaderForeColor = System.Drawing.Color.Black;
            HeaderBold = true;

            SubHeaderFontName = style.FontName;
            SubHeaderFontSize = 10;
            SubHeaderForeColor = System.Drawing.Color.Gray;
            SubHeaderBold = true;

            RowCaptionFontName = style.FontName;
            RowCaptionFontSize = 10;
            RowCaptionForeColor = System.Drawing.Color.Gray;
            RowCaptionBold = true;
            // Caption cells take 15 percent of the table width by default; AddCaption converts the
            // percentage to fiftieths of a percent.
            CaptionWidthPercent = 15;
        }

        private void CreateTempDirectory()
        {
            if (!Directory.Exists(tempPath))
            {
                Directory.CreateDirectory(tempPath);
            }
        }

        /// <summary>
        /// Returns null when the export yields empty HTML, and otherwise the HTML plus image bytes
        /// keyed by file name. A row whose insertion throws ArgumentException is left empty but
        /// keeps its table row.
        /// </summary>
        public PreviewGenerationResult Generate(DataSource data)
        {
            string html = null;
            // Generates the view
            using (var docServer = new RichEditDocumentServer())
            {
                SetDefaultStyle(docServer.Document);

                docServer.Document.Paragraphs.Append();
                // prepare and arrange the table
                var mainTable = docServer.Document.Tables.Create(docServer.Document.Range.Start, CalculateRowCount(data) , 2, DevExpress.XtraRichEdit.API.Native.AutoFitBehaviorType.AutoFitToWindow);
                // The formatting and content changes below are batched between BeginUpdate and the
                // EndUpdate call after the row loop.
                mainTable.BeginUpdate();
                // 100 * 50 = 5000 fiftieths of a percent, which is 100 percent of the available
                // width.
                mainTable.SetPreferredWidth(100 * 50, DevExpress.XtraRichEdit.API.Native.WidthType.FiftiethsOfPercent);
                // disable borders
                mainTable.Style.TableBorders.Bottom.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;
                mainTable.Style.TableBorders.Top.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;
                mainTable.Style.TableBorders.Right.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;
                mainTable.Style.TableBorders.Left.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;
                mainTable.Style.TableBorders.InsideHorizontalBorder.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;
                mainTable.Style.TableBorders.InsideVerticalBorder.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.None;

                // Merging and underlining run before any text is inserted, so the insert methods
                // can rely on an uncaptioned row having only column 0.
                FormatCells(mainTable, data);

                AddHeader(data, docServer, mainTable);
                AddSubheader(data, docServer, mainTable);

                // row starts at 2 and is incremented before use, so the first displayed item lands
                // at index 3 and index 2 stays an empty, underlined spacer. For example, two
                // displayed rows give a five-row table that is filled at indices 3 and 4. Hidden
                // rows do not advance the counter, which matches CalculateRowCount and
                // FormatCells.
                var row = 2; // Header, SubHeader, FirstRow
                foreach (var item in data.Rows)
                {
                    if (item.IsDisplayed)
                    {
                        ++row;
                        // A failing caption or content insert leaves that table row partly or
                        // fully empty. Later rows still go to their own indices because row was
                        // already incremented.
                        try
                        {
                            if (item.HasCaption)
                                AddCaption(docServer, mainTable, row, item);
                            AddRow(docServer, mainTable, row, item);
                        }
                        catch (ArgumentException)
                        {
                            // Data may generate a malformed HTML throwing an exception inside DevExpress. 
                            // This is a problem with their algorithm, not ours, and we can't do anything about it.
                            // Just ignore the row.
                        }
                    }
                }
                mainTable.EndUpdate();

                // Images found during export are saved as files under the image subdirectory of
                // tempPath, and their relative paths are recorded for GetImages.
                uriProvider = new SaveImagesToFilesUriProvider(tempPath);
                html = docServer.Document.GetHtmlText(docServer.Document.Range, uriProvider);
            }
            // Null or empty export output produces no result at all, rather than a result with
            // empty HTML.
            if (string.IsNullOrEmpty(html))
            {
                return null;
            }
            // GetImages loads the saved files back into byte arrays, so the result stays usable
            // after Dispose clears the temp directory.
            return new PreviewGenerationResult(html, uriProvider.GetImages());
        }

        

        /// <summary>
        /// Inserts Header at the start of merged row 0 and then formats the cell. The range is
        /// fetched again after the insertion, so it spans the new text.
        /// </summary>
        private void AddHeader(DataSource data, RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable)
        {
            try {
                docServer.Document.InsertText(mainTable.Cell(HeaderRowIndex, 0).Range.Start, data.Header);
                var range = mainTable.Cell(HeaderRowIndex, 0).Range;
                var props = docServer.Document.BeginUpdateCharacters(range);
                props.FontName = HeaderFontName;
                props.FontSize = HeaderFontSize;
                props.ForeColor = HeaderForeColor;
                props.Bold = HeaderBold;
                docServer.Document.EndUpdateCharacters(props);
            } catch (ArgumentException) {
                // Data may generate a malformed HTML throwing an exception inside DevExpress. 
                // This is a problem with their algorithm, not ours, and we can't do anything about it.
                // Just show an empty header.
            }
        }

        /// <summary>
        /// Follows the same steps as AddHeader, but for row 1 with the subheader formatting; the
        /// cell range is read after insertion so that it covers the inserted text.
        /// </summary>
        private void AddSubheader(DataSource data, RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable)
        {
			try {
				docServer.Document.InsertText(mainTable.Cell(SubheaderRowIndex, 0).Range.Start, data.SubHeader);
				var range = mainTable.Cell(SubheaderRowIndex, 0).Range;
				var props = docServer.Document.BeginUpdateCharacters(range);
				props.FontName = SubHeaderFontName;
				props.FontSize = SubHeaderFontSize;
				props.ForeColor = SubHeaderForeColor;
				props.Bold = SubHeaderBold;
				docServer.Document.EndUpdateCharacters(props);
			} catch (ArgumentException) {
				// Data may generate a malformed HTML throwing an exception inside DevExpress. 
				// This is a problem with their algorithm, not ours, and we can't do anything about it.
				// Just show an empty subheader.
			}
		}

        /// <summary>
        /// Any row that is none of the three subclasses, including a plain DataSourceRow, falls
        /// through to unformatted text insertion.
        /// </summary>
        private void AddRow(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, DataSourceRow row)
        {
            var attachmentRow = row as AttachmentLinksDataSourceRow;
            // NOTE Order matters, some classes are derived from other classes

            // an attachment link
            if (attachmentRow != null)
            {
                AddLinksRow(docServer, mainTable, tableRowIndex, attachmentRow);
                return;
            }

            var htmlRow = row as HtmlDataSourceRow;
            if (htmlRow != null)
            {
                AddHtmlRow(docServer, mainTable, tableRowIndex, htmlRow);
                return;
            }

            var rtfRow = row as RtfDataSourceRow;
            if (rtfRow != null)
            {
                AddRtfRow(docServer, mainTable, tableRowIndex, rtfRow);
                return;
            }

            // default
            AddTextRow(docServer, mainTable, tableRowIndex, row);
        }

        /// <summary>
        /// Writes every link into the content cell: column 1 when the row has a caption, otherwise
        /// column 0. Each link is inserted at the cell's start, so a later link lands ahead of
        /// earlier ones, and each is followed by "; ". For example, links A then B read as "B; A;
        /// ".
        /// </summary>
        private void AddLinksRow(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, AttachmentLinksDataSourceRow row)
        {
            var cellOffset = row.HasCaption ? 1 : 0;
            foreach (var attachment in row.Links)
            {
                var attachmentTextPosition = docServer.Document.InsertText(mainTable.Cell(tableRowIndex, cellOffset).Range.Start, attachment.Caption);
                var oldProps = docServer.Document.BeginUpdateCharacters(attachmentTextPosition);
                oldProps.Reset();
                docServer.Document.EndUpdateCharacters(oldProps);

                Utils.FillHyperlink(
                    docServer.Document.Hyperlinks.Create(attachmentTextPosition),
                    Controls.TextEditor.Dialogs.HyperlinkType.URL,
                    attachment.Value,
                    "",
                    "",
                    false);

                // separate with a semicolon
                docServer.Document.InsertText(attachmentTextPosition.End, "; ");
            }
        }

        /// <summary>
        /// When the row carries pictures, an EmbeddedPictureUriStreamProvider is registered with
        /// the server's IUriStreamService, so image URLs under the image directory name in the HTML
        /// resolve to the row's byte arrays. The finally block unregisters it, even when the insert
        /// throws, so one row's pictures are not served for later rows.
        /// </summary>
        private void AddHtmlRow(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, HtmlDataSourceRow row)
        {
            IUriStreamService uriService = null;
            IUriStreamProvider uriProvider = null;
            // A null or empty Pictures dictionary skips registration; uriService then stays null
            // and the finally block does nothing.
            if (row.Pictures != null && row.Pictures.Count > 0)
            {
                uriService = docServer.GetService(typeof(IUriStreamService)) as IUriStreamService;
                uriProvider = new EmbeddedPictureUriStreamProvider(row.Pictures);
                uriService.RegisterProvider(uriProvider);
            }
            try
            {
                var cellOffset = row.HasCaption ? 1 : 0;
                docServer.Document.InsertHtmlText(mainTable.Cell(tableRowIndex, cellOffset).Range.Start, row.Text, DevExpress.XtraRichEdit.API.Native.InsertOptions.KeepSourceFormatting);
            }
            finally
            {
                if (uriService != null)
                    uriService.UnregisterProvider(uriProvider);
            }
        }

        /// <summary>
        /// Inserts the RTF with its own formatting kept, into column 1 beside a caption or into the
        /// merged column 0 otherwise.
        /// </summary>
        private void AddRtfRow(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, RtfDataSourceRow row)
        {
            var cellOffset = row.HasCaption ? 1 : 0;
            docServer.Document.InsertRtfText(mainTable.Cell(tableRowIndex, cellOffset).Range.Start, row.Text, DevExpress.XtraRichEdit.API.Native.InsertOptions.KeepSourceFormatting);
        }

        /// <summary>
        /// The cell is chosen by HasCaption, the same test FormatCells used to decide on merging:
        /// column 1 beside a caption, column 0 in a merged row. After insertion, Reset is applied
        /// to the character properties of the whole content cell.
        /// </summary>
        private void AddTextRow(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, DataSourceRow row)
        {
			var cellOffset = row.HasCaption ? 1 : 0;
			docServer.Document.InsertText(mainTable.Cell(tableRowIndex, cellOffset).Range.Start, row.Text);

			var range	= mainTable.Cell(tableRowIndex, cellOffset).Range;
			var props	= docServer.Document.BeginUpdateCharacters(range);
			props.Reset();
			docServer.Document.EndUpdateCharacters(props);
		}

        /// <summary>
        /// Runs only for rows with HasCaption, whose cells FormatCells left unmerged. It writes the
        /// caption plus a colon into column 0 and sets that cell's preferred width; the default 15
        /// percent becomes 750 fiftieths.
        /// </summary>
        private void AddCaption(RichEditDocumentServer docServer, DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex, DataSourceRow row)
        {
			docServer.Document.InsertText(mainTable.Cell(tableRowIndex, 0).Range.Start, row.Caption + ":");

			var range = mainTable.Cell(tableRowIndex, 0).Range;

			mainTable.Cell(tableRowIndex, 0).PreferredWidth = CaptionWidthPercent * 50; // for percent values, multiply by 50
			mainTable.Cell(tableRowIndex, 0).PreferredWidthType = DevExpress.XtraRichEdit.API.Native.WidthType.FiftiethsOfPercent;

			var props = docServer.Document.BeginUpdateCharacters(range);

			props.FontName = RowCaptionFontName;
			props.FontSize = RowCaptionFontSize;
			props.ForeColor = RowCaptionForeColor;
			props.Bold = RowCaptionBold;
			docServer.Document.EndUpdateCharacters(props);
		}

        /// <summary>
        /// Counts three fixed rows (header, subheader and the empty spacer) plus one per displayed
        /// item. For example, five items of which two have blank text and AppendEmpty false give 3
        /// + 3 = 6 rows.
        /// </summary>
        private int CalculateRowCount(DataSource data)
        {
            const int minRowCount = 3; //(header, subheader and 1 line)
            return minRowCount + data.Rows.Count(x => x.IsDisplayed);
        }

        /// <summary>
        /// Walks the rows with the same IsDisplayed filter and index counting as Generate. The
        /// spacer at index 2 is always underlined. A displayed item gets a bottom border when
        /// SeparateFromNext is set, and its two cells are merged when it has no caption.
        /// </summary>
        private void FormatCells(DevExpress.XtraRichEdit.API.Native.Table mainTable, DataSource data)
        {
            MergeRowCells(mainTable, HeaderRowIndex);
            MergeRowCells(mainTable, SubheaderRowIndex);

            var tableRowIndex = 2; // skip header and subheader rows
            UnderlineRow(mainTable, tableRowIndex);
            foreach (var item in data.Rows)
            {
                if (item.IsDisplayed)
                {
                    ++tableRowIndex;
                    if (item.SeparateFromNext)
                    {
                        UnderlineRow(mainTable, tableRowIndex);
                    }

                    if (!item.HasCaption)
                    {
                        MergeRowCells(mainTable, tableRowIndex);
                    }
                }
            }
        }

        /// <summary>
        /// After merging, the row has a single cell, which the insert methods address as column 0.
        /// </summary>
        private void MergeRowCells(DevExpress.XtraRichEdit.API.Native.Table mainTable, int rowIndex)
        {
            mainTable.MergeCells(mainTable.Cell(rowIndex, 0), mainTable.Cell(rowIndex, 1));
        }

        /// <summary>
        /// FormatCells calls this before it merges the same row, so both cells still exist here.
        /// </summary>
        private void UnderlineRow(DevExpress.XtraRichEdit.API.Native.Table mainTable, int tableRowIndex)
        {
            mainTable.Cell(tableRowIndex, 0).Borders.Bottom.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.Single;
            mainTable.Cell(tableRowIndex, 1).Borders.Bottom.LineStyle = DevExpress.XtraRichEdit.API.Native.TableBorderLineStyle.Single;
        }

        /// <summary>
        /// Copies FormattedTextConverter's default style into the document's default character and
        /// paragraph properties, so text inserted without explicit formatting uses that style.
        /// </summary>
        private static void SetDefaultStyle(DevExpress.XtraRichEdit.API.Native.Document document)
        {
            var style = FormattedTextConverter.GetDefaultStyle();

            document.DefaultCharacterProperties.FontName = style.FontName;
            document.DefaultCharacterProperties.FontSize = style.FontSize;

            document.DefaultCharacterProperties.Bold = style.Bold;
            document.DefaultCharacterProperties.Italic = style.Italic;
            // Underline is only ever switched on here; a style without underline leaves the
            // document's existing default as it is.
            if (style.Underline)
            {
                document.DefaultCharacterProperties.Underline = DevExpress.XtraRichEdit.API.Native.UnderlineType.Single;
            }
            document.DefaultCharacterProperties.ForeColor = style.Color;
            document.DefaultCharacterProperties.BackColor = style.BackColor;

            // The alignment is converted between the two enum types by its numeric value.
            document.DefaultParagraphProperties.Alignment = (DevExpress.XtraRichEdit.API.Native.ParagraphAlignment)style.TextAlign;
            // A null TextIndent becomes an indent of 0.
            document.DefaultParagraphProperties.LeftIndent = style.TextIndent != null ? style.TextIndent : 0;
        }

        /// <summary>
        /// Delete the temporary files
        /// </summary>
        public void Dispose()
        {
            Utils.ClearDir(tempPath, true);
        }

        /// <summary>
        /// The result of HTML-code generation
        /// </summary>
        public class PreviewGenerationResult
        {
            /// <summary>
            /// The HTML Code, ready to use
            /// The source is filled with the data from the DataSource
            /// </summary>
            public readonly String Html;

            /// <summary>
            /// The embedded pitures contained the previewed document.
            /// </summary>
            public readonly Dictionary<string, byte[]> Pictures;

            /// <summary>
            /// Stores both references as given; Pictures is the dictionary built by
            /// SaveImagesToFilesUriProvider.GetImages and is keyed by file name.
            /// </summary>
            public PreviewGenerationResult(string html, Dictionary<string, byte[]> pictures)
            {
                Html = html;
                Pictures = pictures;
            }
        }

        /// <summary>
        /// A table for the preview, holding <see cref="DataSourceRow"/> entries
        /// </summary>
        public class DataSource
        {
            /// <summary>
            /// Only the getter is public, so callers add rows to this list instead of replacing it;
            /// list order is display order.
            /// </summary>
            public List<DataSourceRow> Rows { get; private set; }
            public String Header { get; set; }
            public String SubHeader { get; set; }

            public DataSource()
            {
                Rows = new List<DataSourceRow>();
            }
        }

        public class DataSourceRow
        {
            public String Caption { get; set; }
            public String Text { get; set; }
            /// <summary>
            /// AppendEmpty forces the row to be shown even when its content is blank;
            /// SeparateFromNext makes FormatCells put a bottom border under the row.
            /// </summary>
            public bool AppendEmpty { get; set; }
            public bool SeparateFromNext { get; set; }

            public DataSourceRow(string caption, string text)
            {
                Caption = caption;
                Text = text;
            }

            /// <summary>
            /// Example: Text "  " with AppendEmpty false is hidden and takes no table row, while
            /// the same text with AppendEmpty true occupies a row.
            /// </summary>
            public virtual bool IsDisplayed
            {
                get
                {
                    if (AppendEmpty)
                        return true;

                    return !String.IsNullOrWhiteSpace(this.Text);
                }
            }

            /// <summary>
            /// A null, empty or whitespace caption counts as none, which makes FormatCells merge
            /// the row into one full-width cell.
            /// </summary>
            public bool HasCaption
            {
                get { return !String.IsNullOrWhiteSpace(this.Caption); }
            }
        }

        public class RtfDataSourceRow : DataSourceRow
        {
            public RtfDataSourceRow(string caption, string text)
                : base(caption, text)
            {
            }
        }

        public class HtmlDataSourceRow : DataSourceRow
        {
            /// <summary>
            /// Maps file names to image bytes; AddHtmlRow serves these to the HTML importer only
            /// while this row is being inserted.
            /// </summary>
            public Dictionary<string, byte[]> Pictures { get; private set; }

            public HtmlDataSourceRow(string caption, string text, Dictionary<string, byte[]> pictures)
                : base(caption, text)
            {
                Pictures = pictures;
            }
        }

        public class AttachmentLinksDataSourceRow : DataSourceRow
        {
            public ICollection<AttachmentLinkItem> Links { get; private set; }

            /// <summary>
            /// Text is null here, so whether the row is shown depends on the overridden
            /// IsDisplayed, which counts links instead.
            /// </summary>
            public AttachmentLinksDataSourceRow(string caption)
                : base(caption, null)
            {
                Links = new List<AttachmentLinkItem>();
            }

            /// <summary>
            /// Links are appended in call order; AddLinksRow then writes them into the cell in
            /// reverse order.
            /// </summary>
            public void AddLink(string text, string url)
            {
                this.Links.Add(new AttachmentLinkItem { Caption = text, Value = url });
            }

            public override bool IsDisplayed
            {
                get
                {
                    if (AppendEmpty)
                        return true;

                    return this.Links.Count > 0;
                }
            }
        }

        /// <summary>
        /// An easy link data storing format
        /// </summary>
        public struct AttachmentLinkItem
        {
            /// <summary>
            /// Caption is the visible link text; Value becomes the hyperlink target through
            /// Utils.FillHyperlink with the URL type.
            /// </summary>
            public string Caption { get; set; }
            public string Value { get; set; }
        }
    }
}
