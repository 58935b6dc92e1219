// Stand-in for DevExpress (no registry serves it): reads RTF into the document model: character
// formatting, paragraph alignment and indents, bullet and number lists, line breaks and tabs,
// hyperlink fields, bookmarks, pictures and simple tables. Other destinations are skipped.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class RtfReader
	{
		/// <summary>
		/// Headers, footers, footnotes and comments (annotation) are dropped in this stub. The
		/// DevExpress rich text editor keeps them in its document.
		/// </summary>
		private static readonly HashSet<string> Skipped = new HashSet<string>
		{
			"fonttbl", "colortbl", "stylesheet", "info", "listtable", "listoverridetable", "rsidtbl",
			"generator", "xmlnstbl", "mmathPr", "themedata", "colorschememapping", "latentstyles",
			"datastore", "defchp", "defpap", "filetbl", "revtbl", "userprops", "pgdsctbl", "wgrffmtfilter",
			"pntext", "listtext", "header", "footer", "headerl", "headerr", "headerf", "footerl", "footerr",
			"footerf", "footnote", "annotation", "nonshppict", "object", "fldinst", "datafield", "xe", "tc"
		};

		private class State
		{
			public CharFmt Char = new CharFmt();
			public int UnicodeSkip = 1;
		}

		private readonly DocModel doc = new DocModel();
		private readonly List<Elem> elems = new List<Elem>();
		private readonly Dictionary<int, string> fonts = new Dictionary<int, string>();
		private readonly List<Color?> colors = new List<Color?>();
		private ParaFmt para = new ParaFmt();
		private Encoding encoding = Encoding.GetEncoding(1252);
		private readonly Dictionary<string, int> openBookmarks = new Dictionary<string, int>();
		private readonly Dictionary<int, int> listIndexes = new Dictionary<int, int>();
		private readonly Dictionary<int, bool> bulletLists = new Dictionary<int, bool>(), bulletOverrides = new Dictionary<int, bool>();
		// Table being read: rows of cells (start positions).
		private TableData table;
		private List<Span> row;
		private int cellStart = -1;
		// The right edges (\cellx) of the current row's cells, and each read cell's left and right edge.
		private List<int> rowEdges = new List<int>();
		private readonly Dictionary<Span, Tuple<int, int>> cellEdges = new Dictionary<Span, Tuple<int, int>>();

		public static DocModel Read(string rtf)
		{
			// Text that is not RTF is read as plain text.
			if (!RtfContent.IsRtf(rtf))
			{
				var plain = new DocModel();
				plain.SetPlainText(rtf);
				return plain;
			}
			var reader = new RtfReader();
			var root = RtfContent.Parse(rtf);
			reader.ReadHeader(root);
			reader.ReadGroup(root, new State());
			return reader.Finish();
		}

		private DocModel Finish()
		{
			EndTable();
			bool endsInCell = doc.Tables.Any(t => t.Cells.Any(c => c.End == elems.Count));
			// Text after the last \par belongs to the final paragraph; the final \par of RTF text
			// closes the last paragraph, and the model has its own final mark.
			if (elems.Count > 0 && elems[elems.Count - 1].Ch == DocModel.ParagraphMark && !endsInCell)
			{
				doc.Elems[0].Para = elems[elems.Count - 1].Para;
				elems.RemoveAt(elems.Count - 1);
			}
			else
				doc.Elems[0].Para = para.Clone();
			doc.Elems.InsertRange(0, elems);
			return doc;
		}

		private void ReadHeader(RtfNode root)
		{
			foreach (var node in root.Children)
			{
				if (node.IsWord("ansicpg") && node.Parameter.HasValue)
				{
					try { encoding = Encoding.GetEncoding(node.Parameter.Value); } catch (ArgumentException) { } catch (NotSupportedException) { }
				}
				if (node.Kind != RtfNodeKind.Group)
					continue;
				if (node.Destination == "listtable")
				{
					// The number format of each list's first level: 23 is a bullet.
					foreach (var list in node.Children.Where(c => c.Destination == "list"))
					{
						var id = list.Children.FirstOrDefault(c => c.IsWord("listid"))?.Parameter;
						var level = list.Children.FirstOrDefault(c => c.Destination == "listlevel");
						var format = level?.Children.FirstOrDefault(c => c.IsWord("levelnfc") || c.IsWord("levelnfcn"))?.Parameter;
						if (id.HasValue)
							bulletLists[id.Value] = format == 23;
					}
				}
				else if (node.Destination == "listoverridetable")
				{
					foreach (var entry in node.Children.Where(c => c.Destination == "listoverride"))
					{
						var id = entry.Children.FirstOrDefault(c => c.IsWord("listid"))?.Parameter;
						var ls = entry.Children.FirstOrDefault(c => c.IsWord("ls"))?.Parameter;
						if (id.HasValue && ls.HasValue && bulletLists.TryGetValue(id.Value, out bool bullet))
							bulletOverrides[ls.Value] = bullet;
					}
				}
				else if (node.Destination == "fonttbl")
				{
					foreach (var f in node.Children.Where(c => c.Kind == RtfNodeKind.Group))
					{
						var number = f.Children.FirstOrDefault(c => c.IsWord("f"))?.Parameter;
						var name = string.Concat(f.Children.Where(c => c.Kind == RtfNodeKind.Text).Select(c => c.Raw)).Trim().TrimEnd(';').Trim();
						if (number.HasValue)
							fonts[number.Value] = name;
					}
				}
				else if (node.Destination == "colortbl")
				{
					int r = 0, g = 0, b = 0;
					bool any = false;
					foreach (var c in node.Children)
					{
						if (c.IsWord("red")) { r = c.Parameter ?? 0; any = true; }
						else if (c.IsWord("green")) { g = c.Parameter ?? 0; any = true; }
						else if (c.IsWord("blue")) { b = c.Parameter ?? 0; any = true; }
						else if (c.Kind == RtfNodeKind.Text)
						{
							foreach (char ch in c.Raw.Where(ch => ch == ';'))
							{
								colors.Add(any ? Color.FromArgb(r, g, b) : (Color?)null);
								r = g = b = 0; any = false;
							}
						}
					}
				}
			}
		}

		private void Add(char c, State s)
		{
			if (c == DocModel.ParagraphMark)
				elems.Add(new Elem { Ch = c, Fmt = s.Char.Clone(), Para = para.Clone() });
			else
				elems.Add(new Elem { Ch = c, Fmt = s.Char.Clone() });
		}

		private void ReadGroup(RtfNode group, State state)
		{
			string destination = group.Destination;
			bool starred = group.Children.Count > 0 && group.Children[0].Raw == "\\*";
			if (destination == "field")
			{
				ReadField(group, state);
				return;
			}
			if (destination == "bkmkstart" || destination == "bkmkend")
			{
				string name = string.Concat(group.Children.Where(c => c.Kind == RtfNodeKind.Text).Select(c => c.Raw)).Trim();
				if (destination == "bkmkstart")
					openBookmarks[name] = elems.Count;
				else if (openBookmarks.TryGetValue(name, out int start))
				{
					doc.Bookmarks.Add(new Span { Name = name, Start = start, Length = elems.Count - start });
					openBookmarks.Remove(name);
				}
				return;
			}
			if (destination == "pict")
			{
				ReadPicture(group, state);
				return;
			}
			if (destination == "pn")
			{
				ReadOldList(group);
				return;
			}
			if (destination == "shppict")
			{
				foreach (var child in group.Children.Where(c => c.Kind == RtfNodeKind.Group))
					ReadGroup(child, state);
				return;
			}
			if (Skipped.Contains(destination ?? string.Empty) || (starred && destination != "shppict"))
				return;

			var s = new State { Char = state.Char.Clone(), UnicodeSkip = state.UnicodeSkip };
			int skip = 0;
			foreach (var node in group.Children)
			{
				switch (node.Kind)
				{
					case RtfNodeKind.Group:
						ReadGroup(node, s);
						break;
					case RtfNodeKind.ControlWord:
						if (node.Word == "u" && node.Parameter.HasValue)
						{
							Add((char)(node.Parameter.Value < 0 ? node.Parameter.Value + 65536 : node.Parameter.Value), s);
							skip = s.UnicodeSkip;
						}
						else
							ControlWord(node, s);
						break;
					case RtfNodeKind.ControlSymbol:
						if (skip > 0) { skip--; break; }
						Symbol(node.Raw, s);
						break;
					case RtfNodeKind.Text:
						string raw = node.Raw;
						if (skip > 0)
						{
							int cut = Math.Min(skip, raw.Length);
							raw = raw.Substring(cut);
							skip -= cut;
						}
						foreach (char c in raw)
							Add(c, s);
						break;
				}
			}
		}

		private void Symbol(string raw, State s)
		{
			if (raw.StartsWith("\\'") && raw.Length == 4 && int.TryParse(raw.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int code))
				Add(encoding.GetString(new[] { (byte)code })[0], s);
			else if (raw == "\\~")
				Add('\u00A0', s);
			else if (raw == "\\-" || raw == "\\*")
			{
			}
			else if (raw == "\\_")
				Add('\u2011', s);
			else if (raw.Length == 2 && (raw[1] == '\\' || raw[1] == '{' || raw[1] == '}'))
				Add(raw[1], s);
			else if (raw == "\\\r" || raw == "\\\n")
				Add(DocModel.ParagraphMark, s);
		}

		// Document units are 1/300 inch, twips 1/1440 inch.
		internal static float Twips(int twips) => twips * 300f / 1440f;

		private Color? ColorAt(int? index) => index.HasValue && index.Value > 0 && index.Value < colors.Count ? colors[index.Value] : null;

		private void ControlWord(RtfNode node, State s)
		{
			int? p = node.Parameter;
			bool on = p != 0;
			var c = s.Char;
			switch (node.Word)
			{
				case "par": Add(DocModel.ParagraphMark, s); break;
				case "line": Add(DocModel.LineBreak, s); break;
				case "tab": Add('\t', s); break;
				case "emdash": Add('\u2014', s); break;
				case "endash": Add('\u2013', s); break;
				case "bullet": Add('\u2022', s); break;
				case "lquote": Add('\u2018', s); break;
				case "rquote": Add('\u2019', s); break;
				case "ldblquote": Add('\u201C', s); break;
				case "rdblquote": Add('\u201D', s); break;
				case "uc": s.UnicodeSkip = p ?? 1; break;
				case "plain": s.Char = new CharFmt(); break;
				case "b": c.Bold = on ? true : (bool?)null; break;
				case "i": c.Italic = on ? true : (bool?)null; break;
				case "v": c.Hidden = on ? true : (bool?)null; break;
				case "caps": c.AllCaps = on ? true : (bool?)null; break;
				case "ul": c.Underline = on ? UnderlineType.Single : (UnderlineType?)null; break;
				case "uldb": c.Underline = UnderlineType.Double; break;
				case "uld": c.Underline = UnderlineType.Dotted; break;
				case "ulnone": c.Underline = null; break;
				case "strike": c.Strikeout = on ? StrikeoutType.Single : (StrikeoutType?)null; break;
				case "striked": c.Strikeout = on ? StrikeoutType.Double : (StrikeoutType?)null; break;
				case "super": c.Superscript = true; c.Subscript = null; break;
				case "sub": c.Subscript = true; c.Superscript = null; break;
				case "nosupersub": c.Subscript = c.Superscript = null; break;
				case "fs": if (p > 0) c.FontSize = p.Value / 2f; break;
				case "f": if (p.HasValue && fonts.TryGetValue(p.Value, out string font)) c.FontName = font; break;
				case "cf": c.ForeColor = ColorAt(p); break;
				case "cb":
				case "highlight":
				case "chcbpat": c.BackColor = ColorAt(p); break;
				case "pard":
					para = new ParaFmt();
					break;
				case "ql": para.Alignment = ParagraphAlignment.Left; break;
				case "qc": para.Alignment = ParagraphAlignment.Center; break;
				case "qr": para.Alignment = ParagraphAlignment.Right; break;
				case "qj": para.Alignment = ParagraphAlignment.Justify; break;
				case "li": para.LeftIndent = Twips(p ?? 0); break;
				case "ri": para.RightIndent = Twips(p ?? 0); break;
				case "fi": para.FirstLineIndent = Twips(p ?? 0); break;
				case "ls":
					if (p.HasValue)
					{
						if (!listIndexes.TryGetValue(p.Value, out int index))
						{
							doc.Lists.Add(bulletOverrides.TryGetValue(p.Value, out bool bullet) && bullet
								? new ListData { Format = NumberingFormat.Bullet, Display = "\u00B7", FontName = "Symbol" }
								: new ListData());
							index = listIndexes[p.Value] = doc.Lists.Count - 1;
						}
						para.ListIndex = index;
					}
					break;
				case "ilvl": para.ListLevel = p ?? 0; break;
				case "trowd":
					if (table == null)
						table = new TableData();
					row = new List<Span>();
					rowEdges = new List<int>();
					cellStart = -1;
					break;
				case "cellx":
					rowEdges.Add(p ?? 0);
					break;
				case "intbl":
					if (table == null)
						table = new TableData();
					if (row == null)
						row = new List<Span>();
					if (cellStart < 0)
						cellStart = elems.Count;
					break;
				case "cell":
					if (cellStart < 0)
						cellStart = elems.Count;
					Add(DocModel.ParagraphMark, s);
					if (row != null)
					{
						var span = new Span { Start = cellStart, Length = elems.Count - cellStart, GrowAtStart = true };
						if (row.Count < rowEdges.Count)
							cellEdges[span] = Tuple.Create(row.Count == 0 ? 0 : rowEdges[row.Count - 1], rowEdges[row.Count]);
						row.Add(span);
					}
					cellStart = -1;
					break;
				case "row":
					if (table != null && row != null && row.Count > 0)
						table.Rows.Add(row);
					row = null;
					break;
				case "brdrnone":
					if (table != null) table.Borders = false;
					break;
			}
			if (node.Word == "par" && table != null && row == null && cellStart < 0)
				EndTable();
		}

		private void EndTable()
		{
			if (table != null && table.Rows.Count > 0)
			{
				// A cell spans the columns whose right edges (of any row) lie within it.
				var edges = table.Cells.Where(cellEdges.ContainsKey).Select(c => cellEdges[c].Item2).Distinct().ToList();
				foreach (var cell in table.Cells.Where(cellEdges.ContainsKey))
					cell.ColSpan = Math.Max(1, edges.Count(e => e > cellEdges[cell].Item1 && e <= cellEdges[cell].Item2));
				doc.Tables.Add(table);
			}
			table = null;
		}

		private void ReadOldList(RtfNode group)
		{
			var words = new HashSet<string>(group.Children.Where(c => c.Kind == RtfNodeKind.ControlWord).Select(c => c.Word));
			bool bullet = words.Contains("pnlvlblt");
			var last = para.ListIndex >= 0 ? doc.Lists[para.ListIndex] : null;
			int previous = elems.Count > 0 ? LastParagraphList() : -1;
			if (previous >= 0 && (doc.Lists[previous].Format == NumberingFormat.Bullet) == bullet)
				para.ListIndex = previous;
			else
			{
				doc.Lists.Add(bullet
					? new ListData { Format = NumberingFormat.Bullet, Display = "\u00B7", FontName = "Symbol" }
					: new ListData { Format = NumberingFormat.Decimal, Start = group.Children.FirstOrDefault(c => c.IsWord("pnstart"))?.Parameter ?? 1 });
				para.ListIndex = doc.Lists.Count - 1;
			}
		}

		private int LastParagraphList()
		{
			for (int i = elems.Count - 1; i >= 0; i--)
				if (elems[i].Ch == DocModel.ParagraphMark)
					return elems[i].Para.ListIndex;
			return -1;
		}

		private void ReadField(RtfNode group, State state)
		{
			var instruction = group.Children.FirstOrDefault(c => c.Destination == "fldinst");
			var result = group.Children.FirstOrDefault(c => c.Destination == "fldrslt");
			string code = instruction == null ? string.Empty : PlainText(instruction).Trim();
			int start = elems.Count;
			if (result != null)
				ReadGroup(new RtfNode { Kind = RtfNodeKind.Group, Children = result.Children.Where(c => !c.IsWord("fldrslt") && c.Raw != "\\*").ToList() }, state);
			if (code.StartsWith("HYPERLINK", StringComparison.OrdinalIgnoreCase))
			{
				var link = new Span { Start = start, Length = elems.Count - start };
				ParseHyperlinkCode(code.Substring(9), link);
				doc.Links.Add(link);
			}
		}

		/// <summary>Reads the arguments of a HYPERLINK field code: "uri" \l "anchor" \o "tooltip" \t "target".</summary>
		internal static void ParseHyperlinkCode(string args, Span link)
		{
			var parts = new List<string>();
			var sb = new StringBuilder();
			bool quoted = false;
			foreach (char c in args + " ")
			{
				if (c == '"') { quoted = !quoted; continue; }
				if (char.IsWhiteSpace(c) && !quoted)
				{
					if (sb.Length > 0) { parts.Add(sb.ToString()); sb.Clear(); }
					continue;
				}
				sb.Append(c);
			}
			for (int i = 0; i < parts.Count; i++)
			{
				string next = i + 1 < parts.Count ? parts[i + 1] : null;
				switch (parts[i])
				{
					case "\\l": link.Anchor = next; i++; break;
					case "\\o": link.ToolTip = next; i++; break;
					case "\\t": link.Target = next; i++; break;
					default:
						if (!parts[i].StartsWith("\\") && link.Uri == null)
							link.Uri = parts[i].Replace("\\\\", "\\");
						break;
				}
			}
		}

		private static string PlainText(RtfNode group)
		{
			var text = new StringBuilder();
			foreach (var node in group.Children)
			{
				if (node.Kind == RtfNodeKind.Group)
					text.Append(PlainText(node));
				else if (node.Kind == RtfNodeKind.Text)
					text.Append(node.Raw);
				else if (node.Kind == RtfNodeKind.ControlSymbol && node.Raw.Length == 2 && node.Raw != "\\*")
					text.Append(node.Raw[1]);
			}
			return text.ToString();
		}

		private void ReadPicture(RtfNode group, State state)
		{
			var hex = new StringBuilder();
			int goalW = 0, goalH = 0, scaleX = 100, scaleY = 100;
			foreach (var node in group.Children)
			{
				if (node.Kind == RtfNodeKind.Text)
					hex.Append(node.Raw);
				else if (node.IsWord("picwgoal")) goalW = node.Parameter ?? 0;
				else if (node.IsWord("pichgoal")) goalH = node.Parameter ?? 0;
				else if (node.IsWord("picscalex")) scaleX = node.Parameter ?? 100;
				else if (node.IsWord("picscaley")) scaleY = node.Parameter ?? 100;
			}
			string digits = new string(hex.ToString().Where(Uri.IsHexDigit).ToArray());
			var bytes = new byte[digits.Length / 2];
			for (int i = 0; i < bytes.Length; i++)
				bytes[i] = Convert.ToByte(digits.Substring(i * 2, 2), 16);
			Image image;
			try { image = Image.FromStream(new MemoryStream(bytes)); }
			catch (ArgumentException) { return; }
			var data = new ImageData { Bytes = bytes, Image = image, ScaleX = scaleX / 100f, ScaleY = scaleY / 100f };
			elems.Add(new Elem { Ch = DocModel.ObjectChar, Fmt = state.Char.Clone(), Image = data });
		}
	}
}
