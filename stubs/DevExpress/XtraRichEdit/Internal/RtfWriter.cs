// Stand-in for DevExpress (no registry serves it): writes the document model as RTF (fonts, colours,
// character formatting, paragraph alignment and indents, lists, hyperlink fields, bookmarks, PNG
// pictures and simple tables).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class RtfWriter
	{
		private readonly DocModel doc;
		private readonly List<string> fonts = new List<string>();
		private readonly List<Color> colors = new List<Color>();
		private readonly StringBuilder body = new StringBuilder();

		private readonly bool display;

		private RtfWriter(DocModel doc, bool display)
		{
			this.doc = doc;
			this.display = display;
		}

		public static string Write(DocModel doc) => new RtfWriter(doc, false).Write();

		/// <summary>
		/// The RTF a rich text box shows: one character per character of the document, so positions
		/// agree: hyperlinks as blue underlined text, no bookmarks, no final paragraph mark.
		/// </summary>
		public static string WriteForDisplay(DocModel doc) => new RtfWriter(doc, true).Write();

		private int Font(string name)
		{
			name = name ?? "Calibri";
			int i = fonts.IndexOf(name);
			if (i < 0) { fonts.Add(name); i = fonts.Count - 1; }
			return i;
		}

		private int ColorIndex(Color c)
		{
			int i = colors.FindIndex(x => x.ToArgb() == c.ToArgb());
			if (i < 0) { colors.Add(c); i = colors.Count - 1; }
			return i + 1;
		}

		/// <summary>Mono's rich text box does not read pictures; it shows a placeholder character instead.</summary>
		private static readonly bool MonoBox = Type.GetType("Mono.Runtime") != null;

		private static int Twips(float? documents) => (int)Math.Round((documents ?? 0) * 1440f / 300f);

		private string Write()
		{
			Font(doc.DefaultChar.FontName);
			var marks = doc.MarkPositions();
			int start = 0;
			for (int p = 0; p < marks.Count; p++)
			{
				int end = marks[p];
				var pf = doc.Elems[end].Para ?? new ParaFmt();
				var table = doc.TableOf(start, out Span cell);
				var tableRow = cell == null ? null : doc.Tables.SelectMany(t => t.Rows).First(r => r.Contains(cell));
				// A rich text box shows the cells as paragraphs (not every box reads RTF tables).
				if (display)
					cell = null;
				if (cell != null && tableRow[0] == cell)
				{
					body.Append("\\trowd");
					int right = 0, columns = table.Rows.Max(r => r.Sum(c => c.ColSpan));
					foreach (var c in tableRow)
					{
						if (c.BottomBorder != TableBorderLineStyle.None)
							body.Append("\\clbrdrb\\brdrs\\brdrw10");
						// Every row is written 9000 twips wide, with that width split evenly by
						// column span. For example, with 3 columns a cell spanning 2 of them adds
						// 6000. DevExpress instead writes each table's own column widths.
						right += 9000 / columns * c.ColSpan;
						body.Append("\\cellx").Append(right);
					}
					body.Append(' ');
				}
				body.Append("\\pard");
				if (cell != null) body.Append("\\intbl");
				switch (pf.Alignment ?? doc.DefaultPara.Alignment)
				{
					case ParagraphAlignment.Center: body.Append("\\qc"); break;
					case ParagraphAlignment.Right: body.Append("\\qr"); break;
					case ParagraphAlignment.Justify: body.Append("\\qj"); break;
				}
				float? left = pf.LeftIndent ?? doc.DefaultPara.LeftIndent;
				if (left.HasValue && left != 0) body.Append("\\li").Append(Twips(left));
				if (pf.FirstLineIndent.HasValue && pf.FirstLineIndent != 0) body.Append("\\fi").Append(Twips(pf.FirstLineIndent));
				if (pf.RightIndent.HasValue && pf.RightIndent != 0) body.Append("\\ri").Append(Twips(pf.RightIndent));
				if (pf.ListIndex >= 0 && pf.ListIndex < doc.Lists.Count)
				{
					var list = doc.Lists[pf.ListIndex];
					int number = list.Start + Enumerable.Range(0, p).Count(i => doc.Elems[marks[i]].Para?.ListIndex == pf.ListIndex);
					if (list.Format == NumberingFormat.Bullet)
						body.Append("{\\pntext\\f").Append(Font("Symbol")).Append("\\'B7\\tab}{\\*\\pn\\pnlvlblt\\pnf").Append(Font("Symbol")).Append("\\pnindent0{\\pntxtb\\'B7}}");
					else
						body.Append("{\\pntext ").Append(Escape(list.Number(number))).Append("\\tab}{\\*\\pn\\pnlvlbody\\pndec\\pnstart").Append(list.Start).Append("\\pnindent0{\\pntxta.}}");
				}
				// A space ends the last control word (after a group it would be text).
				if (body[body.Length - 1] != '}')
					body.Append(' ');
				WriteRuns(start, end);
				if (display && p == marks.Count - 1 && cell == null)
					break;
				body.Append(cell != null && end == cell.End - 1 ? "\\cell " : "\\par\r\n");
				if (cell != null && end == cell.End - 1 && tableRow[tableRow.Count - 1] == cell)
					body.Append("\\row\r\n");
				start = end + 1;
			}
			var sb = new StringBuilder("{\\rtf1\\ansi\\ansicpg1252\\deff0{\\fonttbl");
			for (int i = 0; i < fonts.Count; i++)
				sb.Append("{\\f").Append(i).Append(fonts[i] == "Symbol" ? "\\ftech\\fcharset2 " : "\\fnil ").Append(Escape(fonts[i])).Append(";}");
			sb.Append("}{\\colortbl ;");
			foreach (var c in colors)
				sb.Append("\\red").Append(c.R).Append("\\green").Append(c.G).Append("\\blue").Append(c.B).Append(';');
			sb.Append("}\r\n");
			var d = doc.DefaultChar;
			sb.Append("\\f").Append(Font(d.FontName)).Append("\\fs").Append((int)Math.Round((d.FontSize ?? 11) * 2)).Append(' ');
			sb.Append(body).Append('}');
			return sb.ToString();
		}

		private void WriteRuns(int start, int end)
		{
			int i = start;
			while (i < end)
			{
				var link = doc.Links.FirstOrDefault(l => l.Start == i && l.Length > 0 && l.End <= end);
				if (link != null && display)
				{
					WritePlain(i, link.End, true);
					i = link.End;
					continue;
				}
				if (link != null)
				{
					body.Append("{\\field{\\*\\fldinst{HYPERLINK \"").Append(Escape(link.Uri ?? string.Empty)).Append('"');
					if (!string.IsNullOrEmpty(link.Anchor)) body.Append(" \\\\l \"").Append(Escape(link.Anchor)).Append('"');
					if (!string.IsNullOrEmpty(link.ToolTip)) body.Append(" \\\\o \"").Append(Escape(link.ToolTip)).Append('"');
					if (!string.IsNullOrEmpty(link.Target)) body.Append(" \\\\t \"").Append(Escape(link.Target)).Append('"');
					body.Append("}}{\\fldrslt{");
					WritePlain(i, link.End);
					body.Append("}}}");
					i = link.End;
					continue;
				}
				int next = end;
				foreach (var l in doc.Links.Where(l => l.Start > i && l.Start < next))
					next = l.Start;
				WritePlain(i, next);
				i = next;
			}
			if (display)
				return;
			// Bookmarks that end, or start, at the paragraph mark.
			foreach (var b in doc.Bookmarks.Where(b => b.End == end && b.Length > 0))
				body.Append("{\\*\\bkmkend ").Append(Escape(b.Name)).Append('}');
			foreach (var b in doc.Bookmarks.Where(b => b.Start == end))
				body.Append("{\\*\\bkmkstart ").Append(Escape(b.Name)).Append("}{\\*\\bkmkend ").Append(Escape(b.Name)).Append('}');
		}

		private void WritePlain(int from, int to, bool asLink = false)
		{
			CharFmt current = null;
			for (int i = from; i < to; i++)
			{
				foreach (var b in doc.Bookmarks.Where(b => !display && b.End == i && b.Length > 0))
					body.Append("{\\*\\bkmkend ").Append(Escape(b.Name)).Append('}');
				foreach (var b in doc.Bookmarks.Where(b => !display && b.Start == i))
				{
					body.Append("{\\*\\bkmkstart ").Append(Escape(b.Name)).Append('}');
					if (b.Length == 0)
						body.Append("{\\*\\bkmkend ").Append(Escape(b.Name)).Append('}');
				}
				var e = doc.Elems[i];
				var f = e.Fmt.Over(doc.DefaultChar);
				if (asLink)
				{
					f.ForeColor = Color.Blue;
					f.Underline = UnderlineType.Single;
				}
				if (current == null || !current.SameAs(f))
				{
					if (current != null) body.Append('}');
					body.Append('{');
					WriteFormat(f);
					current = f;
				}
				if (e.Image != null && (!display || !MonoBox) && e.Image.Image != null)
					WritePicture(e.Image);
				else if (e.Image != null)
					body.Append("\\u-4?");
				else
					body.Append(EscapeChar(e.Ch));
			}
			if (current != null) body.Append('}');
		}

		private void WriteFormat(CharFmt f)
		{
			body.Append("\\f").Append(Font(f.FontName));
			body.Append("\\fs").Append((int)Math.Round((f.FontSize ?? 11) * 2));
			if (f.Bold == true) body.Append("\\b");
			if (f.Italic == true) body.Append("\\i");
			if (f.Hidden == true) body.Append("\\v");
			if (f.AllCaps == true) body.Append("\\caps");
			if (f.Underline.HasValue && f.Underline != UnderlineType.None) body.Append(f.Underline == UnderlineType.Double ? "\\uldb" : "\\ul");
			if (f.Strikeout.HasValue && f.Strikeout != StrikeoutType.None) body.Append(f.Strikeout == StrikeoutType.Double ? "\\striked1" : "\\strike");
			if (f.Superscript == true) body.Append("\\super");
			if (f.Subscript == true) body.Append("\\sub");
			if (f.ForeColor.HasValue && !f.ForeColor.Value.IsEmpty && f.ForeColor.Value.A > 0) body.Append("\\cf").Append(ColorIndex(f.ForeColor.Value));
			if (f.BackColor.HasValue && !f.BackColor.Value.IsEmpty && f.BackColor.Value.A > 0) body.Append("\\highlight").Append(ColorIndex(f.BackColor.Value));
			body.Append(' ');
		}

		private void WritePicture(ImageData image)
		{
			byte[] png;
			using (var ms = new MemoryStream())
			{
				image.Image.Save(ms, ImageFormat.Png);
				png = ms.ToArray();
			}
			int w = (int)Math.Round(image.Image.Width * 1440f / image.Image.HorizontalResolution);
			int h = (int)Math.Round(image.Image.Height * 1440f / image.Image.VerticalResolution);
			body.Append("{\\pict\\pngblip\\picw").Append(image.Image.Width).Append("\\pich").Append(image.Image.Height)
				.Append("\\picwgoal").Append(w).Append("\\pichgoal").Append(h)
				.Append("\\picscalex").Append((int)Math.Round(image.ScaleX * 100)).Append("\\picscaley").Append((int)Math.Round(image.ScaleY * 100)).Append("\r\n");
			foreach (byte b in png)
				body.Append(b.ToString("x2", CultureInfo.InvariantCulture));
			body.Append('}');
		}

		private static string EscapeChar(char c)
		{
			switch (c)
			{
				case '\\': return "\\\\";
				case '{': return "\\{";
				case '}': return "\\}";
				case '\t': return "\\tab ";
				case DocModel.LineBreak: return "\\line ";
				case '\u00A0': return "\\~";
			}
			if (c < 0x80)
				return c.ToString();
			return "\\u" + (c > 32767 ? c - 65536 : c).ToString(CultureInfo.InvariantCulture) + "?";
		}

		private static string Escape(string s) => string.Concat((s ?? string.Empty).Select(EscapeChar));
	}
}
