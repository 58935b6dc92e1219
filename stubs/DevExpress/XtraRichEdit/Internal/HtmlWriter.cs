// Stand-in for DevExpress (no registry serves it): writes the document model as HTML: paragraphs
// with alignment and indents, character formatting as inline CSS, hyperlinks, bookmarks (named
// anchors), lists, tables and pictures (their URIs come from the IUriProvider).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using DevExpress.Office.Services;
using DevExpress.Office.Utils;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class HtmlWriter
	{
		private readonly DocModel doc;
		private readonly HtmlDocumentExporterOptions options;
		private readonly IUriProvider uriProvider;
		private readonly StringBuilder sb = new StringBuilder();
		private readonly int rangeStart, rangeEnd;

		private HtmlWriter(DocModel doc, int start, int length, IUriProvider uriProvider, HtmlDocumentExporterOptions options)
		{
			this.doc = doc;
			rangeStart = start;
			rangeEnd = start + length;
			this.uriProvider = uriProvider;
			this.options = options ?? new HtmlDocumentExporterOptions();
		}

		public static string Write(DocModel doc, int start, int length, IUriProvider uriProvider, HtmlDocumentExporterOptions options) =>
			new HtmlWriter(doc, start, length, uriProvider, options).Write();

		internal static string Css(Color c) => "#" + c.R.ToString("x2") + c.G.ToString("x2") + c.B.ToString("x2");

		private static string Num(float f) => f.ToString("0.##", CultureInfo.InvariantCulture);

		private string DefaultCss()
		{
			var d = doc.DefaultChar;
			var css = new StringBuilder();
			if (d.FontName != null) css.Append("font-family:'").Append(d.FontName).Append("';");
			if (d.FontSize.HasValue) css.Append("font-size:").Append(Num(d.FontSize.Value)).Append("pt;");
			if (d.ForeColor.HasValue && d.ForeColor.Value.A > 0) css.Append("color:").Append(Css(d.ForeColor.Value)).Append(';');
			return css.ToString();
		}

		private string Write()
		{
			// In this stub, CssPropertiesExportType only decides where the default character CSS
			// goes. Paragraph and run formatting are always written as inline style attributes.
			// DevExpress, with the Style setting, writes such properties into a style block as
			// classes that the elements name in class attributes.
			bool inline = options.CssPropertiesExportType == CssPropertiesExportType.Inline;
			bool defaultsToCss = options.DefaultCharacterPropertiesExportToCss;
			if (options.ExportRootTag == ExportRootTag.Html)
			{
				sb.Append("<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">\r\n");
				sb.Append("<html xmlns=\"http://www.w3.org/1999/xhtml\"><head><meta http-equiv=\"Content-Type\" content=\"text/html; charset=")
					.Append((options.Encoding ?? Encoding.UTF8).WebName).Append("\" /><title></title>");
				if (defaultsToCss && !inline)
					sb.Append("<style type=\"text/css\">body{").Append(DefaultCss()).Append("}p{margin:0px;}</style>");
				sb.Append("</head>");
			}
			sb.Append("<body");
			if (defaultsToCss && (inline || options.ExportRootTag == ExportRootTag.Body) && DefaultCss().Length > 0)
				sb.Append(" style=\"").Append(DefaultCss()).Append('"');
			sb.Append('>');
			WriteBody();
			sb.Append("</body>");
			if (options.ExportRootTag == ExportRootTag.Html)
				sb.Append("</html>");
			return sb.ToString();
		}

		private void WriteBody()
		{
			var marks = doc.MarkPositions();
			int start = 0;
			int openList = -1;
			TableData openTable = null;
			List<Span> openRow = null;
			Span openCell = null;
			for (int p = 0; p < marks.Count; p++)
			{
				int end = marks[p];
				if (end < rangeStart || start >= rangeEnd) { start = end + 1; continue; }
				var pf = doc.Elems[end].Para ?? new ParaFmt();
				var table = doc.TableOf(start, out Span cell);
				bool listParagraph = pf.ListIndex >= 0 && pf.ListIndex < doc.Lists.Count && options.HtmlNumberingListExportFormat == HtmlNumberingListExportFormat.HtmlFormat;
				if (openList >= 0 && (!listParagraph || pf.ListIndex != openList || cell != openCell))
				{
					sb.Append(doc.Lists[openList].Format == NumberingFormat.Bullet ? "</ul>" : "</ol>");
					openList = -1;
				}
				if (openCell != null && cell != openCell)
				{
					sb.Append("</td>");
					openCell = null;
					var row = openTable.Rows.First(r => r.Contains(openRow[0]));
					if (cell == null || !row.Contains(cell))
					{
						sb.Append("</tr>");
						openRow = null;
					}
				}
				if (openTable != null && table != openTable)
				{
					sb.Append("</table>");
					openTable = null;
				}
				if (table != null && openTable == null)
				{
					sb.Append("<table style=\"border-collapse:collapse;");
					if (table.PreferredWidthType == WidthType.FiftiethsOfPercent && table.PreferredWidth > 0)
						sb.Append("width:").Append(Num(table.PreferredWidth / 50f)).Append("%;");
					sb.Append("\"").Append(table.Borders ? " border=\"1\"" : string.Empty).Append('>');
					openTable = table;
				}
				if (cell != null && openCell == null)
				{
					if (openRow == null)
					{
						sb.Append("<tr>");
						openRow = table.Rows.First(r => r.Contains(cell));
					}
					sb.Append("<td");
					if (cell.ColSpan > 1) sb.Append(" colspan=\"").Append(cell.ColSpan).Append('"');
					var css = new StringBuilder("vertical-align:top;");
					if (cell.PreferredWidthType == WidthType.FiftiethsOfPercent && cell.PreferredWidth > 0)
						css.Append("width:").Append(Num(cell.PreferredWidth / 50f)).Append("%;");
					if (cell.BottomBorder != TableBorderLineStyle.None)
						css.Append("border-bottom:solid 1px #000000;");
					sb.Append(" style=\"").Append(css).Append("\">");
					openCell = cell;
				}
				if (listParagraph && openList < 0)
				{
					var list = doc.Lists[pf.ListIndex];
					sb.Append(list.Format == NumberingFormat.Bullet ? "<ul>" : (list.Start != 1 ? "<ol start=\"" + list.Start + "\">" : "<ol>"));
					openList = pf.ListIndex;
				}
				string tag = listParagraph ? "li" : "p";
				sb.Append('<').Append(tag).Append(" style=\"").Append(ParagraphCss(pf)).Append("\">");
				if (!listParagraph && pf.ListIndex >= 0 && pf.ListIndex < doc.Lists.Count)
				{
					var list = doc.Lists[pf.ListIndex];
					int number = list.Start + Enumerable.Range(0, p).Count(i => doc.Elems[marks[i]].Para?.ListIndex == pf.ListIndex);
					sb.Append(list.Format == NumberingFormat.Bullet ? "&#8226;&#160;" : WebUtility.HtmlEncode(list.Number(number)) + "&#160;");
				}
				int from = Math.Max(start, rangeStart), to = Math.Min(end, rangeEnd);
				if (from >= to && BookmarksAt(end).Count == 0)
					sb.Append("&#160;");
				else
					WriteRuns(from, to, end);
				sb.Append("</").Append(tag).Append('>');
				start = end + 1;
			}
			if (openList >= 0) sb.Append(doc.Lists[openList].Format == NumberingFormat.Bullet ? "</ul>" : "</ol>");
			if (openCell != null) sb.Append("</td></tr>");
			if (openTable != null) sb.Append("</table>");
		}

		private List<Span> BookmarksAt(int position) => doc.Bookmarks.Where(b => b.Start == position).ToList();

		private string ParagraphCss(ParaFmt pf)
		{
			var css = new StringBuilder("margin-top:0px;margin-bottom:0px;");
			switch (pf.Alignment ?? doc.DefaultPara.Alignment)
			{
				case ParagraphAlignment.Center: css.Append("text-align:center;"); break;
				case ParagraphAlignment.Right: css.Append("text-align:right;"); break;
				case ParagraphAlignment.Justify: css.Append("text-align:justify;"); break;
			}
			float? left = pf.LeftIndent ?? doc.DefaultPara.LeftIndent;
			if (left.HasValue && left != 0) css.Append("margin-left:").Append(Num(left.Value * 72f / 300f)).Append("pt;");
			if (pf.FirstLineIndent.HasValue && pf.FirstLineIndent != 0) css.Append("text-indent:").Append(Num(pf.FirstLineIndent.Value * 72f / 300f)).Append("pt;");
			return css.ToString();
		}

		private void WriteRuns(int from, int to, int paragraphEnd)
		{
			Span link = null;
			CharFmt current = null;
			for (int i = from; i < to; i++)
			{
				var newLink = doc.Links.FirstOrDefault(l => i >= l.Start && i < l.End);
				if (newLink != link)
				{
					if (current != null) { sb.Append("</span>"); current = null; }
					if (link != null) sb.Append("</a>");
					if (newLink != null)
					{
						string href = newLink.Uri ?? string.Empty;
						if (!string.IsNullOrEmpty(newLink.Anchor)) href += "#" + newLink.Anchor;
						sb.Append("<a href=\"").Append(WebUtility.HtmlEncode(href)).Append('"');
						if (!string.IsNullOrEmpty(newLink.ToolTip)) sb.Append(" title=\"").Append(WebUtility.HtmlEncode(newLink.ToolTip)).Append('"');
						if (!string.IsNullOrEmpty(newLink.Target)) sb.Append(" target=\"").Append(WebUtility.HtmlEncode(newLink.Target)).Append('"');
						sb.Append('>');
					}
					link = newLink;
				}
				foreach (var b in BookmarksAt(i))
				{
					if (current != null) { sb.Append("</span>"); current = null; }
					sb.Append("<a name=\"").Append(WebUtility.HtmlEncode(b.Name)).Append("\"></a>");
				}
				var e = doc.Elems[i];
				var f = options.DefaultCharacterPropertiesExportToCss ? e.Fmt : e.Fmt.Over(doc.DefaultChar);
				if (current == null || !current.SameAs(f))
				{
					if (current != null) sb.Append("</span>");
					string css = CharCss(f);
					sb.Append(css.Length > 0 ? "<span style=\"" + css + "\">" : "<span>");
					current = f;
				}
				if (e.Image != null)
					WriteImage(e.Image);
				else
					sb.Append(EncodeChar(e.Ch, i > from && doc.Elems[i - 1].Ch == ' ', i == from || i + 1 == to));
			}
			if (current != null) sb.Append("</span>");
			if (link != null) sb.Append("</a>");
			if (to == paragraphEnd)
				foreach (var b in BookmarksAt(paragraphEnd))
					sb.Append("<a name=\"").Append(WebUtility.HtmlEncode(b.Name)).Append("\"></a>");
		}

		private static string CharCss(CharFmt f)
		{
			var css = new StringBuilder();
			if (f.FontName != null) css.Append("font-family:'").Append(f.FontName).Append("';");
			if (f.FontSize.HasValue) css.Append("font-size:").Append(Num(f.FontSize.Value)).Append("pt;");
			if (f.Bold.HasValue) css.Append("font-weight:").Append(f.Bold.Value ? "bold" : "normal").Append(';');
			if (f.Italic.HasValue) css.Append("font-style:").Append(f.Italic.Value ? "italic" : "normal").Append(';');
			var decoration = new List<string>();
			if (f.Underline.HasValue && f.Underline != UnderlineType.None) decoration.Add("underline");
			if (f.Strikeout.HasValue && f.Strikeout != StrikeoutType.None) decoration.Add("line-through");
			if (decoration.Count > 0) css.Append("text-decoration:").Append(string.Join(" ", decoration)).Append(';');
			if (f.ForeColor.HasValue && f.ForeColor.Value.A > 0) css.Append("color:").Append(Css(f.ForeColor.Value)).Append(';');
			if (f.BackColor.HasValue && f.BackColor.Value.A > 0) css.Append("background-color:").Append(Css(f.BackColor.Value)).Append(';');
			if (f.Superscript == true) css.Append("vertical-align:super;");
			if (f.Subscript == true) css.Append("vertical-align:sub;");
			if (f.Hidden == true) css.Append("display:none;");
			if (f.AllCaps == true) css.Append("text-transform:uppercase;");
			return css.ToString();
		}

		private static string EncodeChar(char c, bool afterSpace, bool edge)
		{
			switch (c)
			{
				case '<': return "&lt;";
				case '>': return "&gt;";
				case '&': return "&amp;";
				case '"': return "&quot;";
				case '\t': return "&#9;";
				case '\u00A0': return "&#160;";
				case DocModel.LineBreak: return "<br />";
				case ' ': return afterSpace || edge ? "&#160;" : " ";
			}
			return c < 0x80 ? c.ToString() : "&#" + (int)c + ";";
		}

		private void WriteImage(ImageData image)
		{
			var office = new OfficeImage(image.Image, image.Uri, image.Bytes);
			string src;
			if (uriProvider != null)
				src = uriProvider.CreateImageUri(string.Empty, office, string.Empty);
			else if (options.EmbedImages || string.IsNullOrEmpty(image.Uri))
				src = new Office.Services.Implementation.DataStringUriProvider().CreateImageUri(string.Empty, office, string.Empty);
			else
				src = image.Uri;
			sb.Append("<img src=\"").Append(WebUtility.HtmlEncode(src ?? string.Empty)).Append('"');
			if (image.Image != null)
			{
				sb.Append(" width=\"").Append((int)Math.Round(image.Image.Width * image.ScaleX)).Append('"');
				sb.Append(" height=\"").Append((int)Math.Round(image.Image.Height * image.ScaleY)).Append('"');
			}
			sb.Append(" alt=\"\" />");
		}
	}
}
