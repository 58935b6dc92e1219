// Stand-in for DevExpress (no registry serves it): reads HTML into the document model: block
// elements become paragraphs; b/i/u/s/sup/sub/font/span and inline or class CSS become character
// formatting; a href and a name become hyperlinks and bookmarks; lists, tables and pictures (data
// URIs, the registered IUriStreamProvider streams, files) are read. Script and style text is not.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class HtmlReader
	{
		private static readonly HashSet<string> Blocks = new HashSet<string>
		{
			"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "ul", "ol", "table", "tr", "td", "th", "blockquote",
			"pre", "center", "dl", "dt", "dd", "hr", "address", "section", "article", "header", "footer", "body", "form"
		};

		private static readonly HashSet<string> Void = new HashSet<string> { "br", "img", "hr", "meta", "link", "input", "col", "base", "wbr", "area", "param" };

		private class Frame
		{
			public string Tag;
			public CharFmt Char;
			public ParaFmt Para;
			public Span Link, Bookmark, Cell;
			public TableData Table;
			public int ListIndex = -2;
			/// <summary>The number of characters read when the element opened.</summary>
			public int Start;
		}

		private readonly DocModel doc = new DocModel();
		private readonly List<Elem> elems = new List<Elem>();
		private readonly Stack<Frame> stack = new Stack<Frame>();
		private readonly Dictionary<string, string> classCss = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private readonly Func<string, Stream> resolve;
		private readonly bool pictures;
		private bool paragraphHasContent, pendingSpace;
		private CharFmt pendingSpaceFormat;
		private readonly Stack<List<Span>> rows = new Stack<List<Span>>();

		private HtmlReader(Func<string, Stream> resolve, bool pictures)
		{
			this.resolve = resolve;
			this.pictures = pictures;
		}

		/// <summary>Reads the HTML; resolve gives a picture's data for its src (or null).</summary>
		public static DocModel Read(string html, Func<string, Stream> resolve, bool pictures)
		{
			var reader = new HtmlReader(resolve, pictures);
			reader.stack.Push(new Frame { Tag = "#root", Char = new CharFmt(), Para = new ParaFmt() });
			reader.Parse(html ?? string.Empty);
			return reader.Finish();
		}

		private Frame Top => stack.Peek();

		private DocModel Finish()
		{
			if (elems.Count > 0 && paragraphHasContent)
				Mark();
			bool endsInCell = doc.Tables.Any(t => t.Cells.Any(c => c.End == elems.Count));
			if (elems.Count > 0 && !endsInCell)
			{
				doc.Elems[0].Para = elems[elems.Count - 1].Para;
				elems.RemoveAt(elems.Count - 1);
			}
			doc.Elems.InsertRange(0, elems);
			return doc;
		}

		private void Parse(string html)
		{
			foreach (Match m in Regex.Matches(html, @"<style[^>]*>(.*?)</style>", RegexOptions.Singleline | RegexOptions.IgnoreCase))
				foreach (Match rule in Regex.Matches(m.Groups[1].Value, @"([^{}]+)\{([^}]*)\}"))
					foreach (var selector in rule.Groups[1].Value.Split(','))
					{
						string key = selector.Trim();
						classCss[key] = classCss.TryGetValue(key, out string old) ? old + ";" + rule.Groups[2].Value : rule.Groups[2].Value;
					}
			int pos = 0;
			while (pos < html.Length)
			{
				int lt = html.IndexOf('<', pos);
				if (lt < 0) { Text(html.Substring(pos)); break; }
				if (lt > pos) Text(html.Substring(pos, lt - pos));
				if (html.Length > lt + 3 && string.CompareOrdinal(html, lt, "<!--", 0, 4) == 0)
				{
					int endComment = html.IndexOf("-->", lt + 4, StringComparison.Ordinal);
					pos = endComment < 0 ? html.Length : endComment + 3;
					continue;
				}
				int gt = html.IndexOf('>', lt);
				if (gt < 0) { Text(html.Substring(lt)); break; }
				string tag = html.Substring(lt + 1, gt - lt - 1);
				pos = gt + 1;
				var name = Regex.Match(tag, @"^/?\s*([A-Za-z0-9:]+)");
				if (!name.Success)
					continue;
				string tagName = name.Groups[1].Value.ToLowerInvariant();
				if (tag.StartsWith("/"))
					Close(tagName);
				else
				{
					if (tagName == "script" || tagName == "style" || tagName == "title")
					{
						int close = html.IndexOf("</" + tagName, pos, StringComparison.OrdinalIgnoreCase);
						pos = close < 0 ? html.Length : Math.Max(pos, html.IndexOf('>', close) + 1);
						continue;
					}
					Open(tagName, Attributes(tag), tag.EndsWith("/"));
				}
			}
		}

		private static Dictionary<string, string> Attributes(string tag)
		{
			var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (Match a in Regex.Matches(tag, @"([A-Za-z_:][-A-Za-z0-9_:.]*)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+))"))
				result[a.Groups[1].Value] = WebUtility.HtmlDecode(a.Groups[2].Success ? a.Groups[2].Value : a.Groups[3].Success ? a.Groups[3].Value : a.Groups[4].Value);
			return result;
		}

		private void Mark()
		{
			elems.Add(new Elem { Ch = DocModel.ParagraphMark, Fmt = Top.Char.Clone(), Para = Top.Para.Clone() });
			paragraphHasContent = false;
			pendingSpace = false;
		}

		private void Break()
		{
			if (paragraphHasContent)
				Mark();
		}

		private void Add(char c)
		{
			elems.Add(new Elem { Ch = c, Fmt = Top.Char.Clone() });
			paragraphHasContent = true;
		}

		private void Text(string raw)
		{
			if (stack.Any(f => f.Tag == "head" || f.Tag == "title"))
				return;
			bool pre = stack.Any(f => f.Tag == "pre");
			string text = WebUtility.HtmlDecode(raw);
			foreach (char c in text)
			{
				if (!pre && (c == ' ' || c == '\r' || c == '\n' || c == '\t'))
				{
					if (paragraphHasContent && elems.Count > 0 && elems[elems.Count - 1].Ch != DocModel.LineBreak && !pendingSpace)
					{
						pendingSpace = true;
						pendingSpaceFormat = Top.Char.Clone();
					}
					continue;
				}
				FlushSpace();
				if (pre && c == '\n') { Mark(); continue; }
				if (c == '\r') continue;
				Add(c);
			}
		}

		/// <summary>Writes the space that whitespace before this point stands for.</summary>
		private void FlushSpace()
		{
			if (!pendingSpace)
				return;
			elems.Add(new Elem { Ch = ' ', Fmt = pendingSpaceFormat });
			pendingSpace = false;
		}

		private void Open(string tag, Dictionary<string, string> attributes, bool selfClosing)
		{
			var parent = Top;
			var frame = new Frame { Tag = tag, Char = parent.Char.Clone(), Para = parent.Para.Clone(), ListIndex = parent.ListIndex };
			if (Blocks.Contains(tag))
				Break();
			else
				FlushSpace();
			frame.Start = elems.Count;
			switch (tag)
			{
				case "b": case "strong": frame.Char.Bold = true; break;
				case "i": case "em": frame.Char.Italic = true; break;
				case "u": case "ins": frame.Char.Underline = UnderlineType.Single; break;
				case "s": case "strike": case "del": frame.Char.Strikeout = StrikeoutType.Single; break;
				case "sup": frame.Char.Superscript = true; break;
				case "sub": frame.Char.Subscript = true; break;
				case "center": frame.Para.Alignment = ParagraphAlignment.Center; break;
				case "h1": case "h2": case "h3": case "h4": case "h5": case "h6":
					frame.Char.Bold = true;
					frame.Char.FontSize = new[] { 24f, 18f, 13.5f, 12f, 10f, 7.5f }[tag[1] - '1'];
					break;
				case "font":
					if (attributes.TryGetValue("face", out string face)) frame.Char.FontName = face.Split(',')[0].Trim().Trim('\'', '"');
					if (attributes.TryGetValue("color", out string fc)) frame.Char.ForeColor = ParseColor(fc);
					if (attributes.TryGetValue("size", out string fs) && int.TryParse(fs, out int size))
						frame.Char.FontSize = new[] { 7.5f, 10f, 12f, 13.5f, 18f, 24f, 36f }[Math.Max(1, Math.Min(7, size)) - 1];
					break;
				case "br":
					Add(DocModel.LineBreak);
					return;
				case "img":
					if (pictures && attributes.TryGetValue("src", out string src))
						Image(src, attributes);
					return;
				case "a":
					if (attributes.TryGetValue("href", out string href))
					{
						frame.Link = new Span { Start = elems.Count };
						int hash = href.IndexOf('#');
						frame.Link.Uri = hash >= 0 ? href.Substring(0, hash) : href;
						frame.Link.Anchor = hash >= 0 ? href.Substring(hash + 1) : null;
						attributes.TryGetValue("title", out frame.Link.ToolTip);
						attributes.TryGetValue("target", out frame.Link.Target);
					}
					else if (attributes.TryGetValue("name", out string anchorName) || attributes.TryGetValue("id", out anchorName))
						frame.Bookmark = new Span { Start = elems.Count, Name = anchorName };
					break;
				case "ul":
				case "ol":
					doc.Lists.Add(tag == "ul"
						? new ListData { Format = NumberingFormat.Bullet, Display = "\u00B7", FontName = "Symbol" }
						: new ListData { Start = attributes.TryGetValue("start", out string st) && int.TryParse(st, out int n) ? n : 1 });
					frame.ListIndex = doc.Lists.Count - 1;
					break;
				case "li":
					if (frame.ListIndex >= 0)
						frame.Para.ListIndex = frame.ListIndex;
					break;
				case "table":
					frame.Table = new TableData { Borders = attributes.TryGetValue("border", out string border) && border != "0" };
					if (attributes.TryGetValue("width", out string tw) && tw.EndsWith("%") && float.TryParse(tw.TrimEnd('%'), NumberStyles.Float, CultureInfo.InvariantCulture, out float twp))
					{
						frame.Table.PreferredWidth = (int)(twp * 50);
						frame.Table.PreferredWidthType = WidthType.FiftiethsOfPercent;
					}
					break;
				case "tr":
					rows.Push(new List<Span>());
					break;
				case "td":
				case "th":
					frame.Cell = new Span { Start = elems.Count, GrowAtStart = true };
					if (attributes.TryGetValue("colspan", out string cs) && int.TryParse(cs, out int span)) frame.Cell.ColSpan = span;
					if (tag == "th") frame.Char.Bold = true;
					break;
			}
			if (attributes.TryGetValue("align", out string align))
				frame.Para.Alignment = Alignment(align) ?? frame.Para.Alignment;
			if (attributes.TryGetValue("class", out string classes))
				foreach (var c in classes.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
					if (classCss.TryGetValue("." + c, out string rule) || classCss.TryGetValue(tag + "." + c, out rule))
						ApplyCss(rule, frame);
			if (classCss.TryGetValue(tag, out string tagRule))
				ApplyCss(tagRule, frame);
			if (attributes.TryGetValue("style", out string style))
				ApplyCss(style, frame);
			if (!selfClosing && !Void.Contains(tag))
				stack.Push(frame);
		}

		private void Close(string tag)
		{
			if (!stack.Any(f => f.Tag == tag))
				return;
			while (stack.Count > 1)
			{
				var frame = stack.Peek();
				// An element with nothing in it still makes a paragraph (an empty cell too).
				bool emptyParagraph = (frame.Tag == "p" || frame.Tag == "li" || frame.Cell != null) && elems.Count == frame.Start;
				if (Blocks.Contains(frame.Tag) && frame.Tag != "tr" && frame.Tag != "table" && frame.Tag != "ul" && frame.Tag != "ol")
				{
					// A lone non-breaking space is how an empty paragraph is written.
					if (paragraphHasContent && elems.Count > 0 && elems[elems.Count - 1].Ch == '\u00A0' && (elems.Count == 1 || elems[elems.Count - 2].Ch == DocModel.ParagraphMark))
						elems.RemoveAt(elems.Count - 1);
					if (paragraphHasContent || emptyParagraph)
						Mark();
				}
				stack.Pop();
				if (frame.Link != null)
				{
					frame.Link.Length = elems.Count - frame.Link.Start;
					if (frame.Link.Length > 0)
						doc.Links.Add(frame.Link);
				}
				if (frame.Bookmark != null)
				{
					frame.Bookmark.Length = elems.Count - frame.Bookmark.Start;
					doc.Bookmarks.Add(frame.Bookmark);
				}
				if (frame.Cell != null && rows.Count > 0)
				{
					frame.Cell.Length = elems.Count - frame.Cell.Start;
					rows.Peek().Add(frame.Cell);
				}
				if (frame.Tag == "tr" && rows.Count > 0)
				{
					var row = rows.Pop();
					var table = stack.FirstOrDefault(f => f.Table != null)?.Table;
					if (table != null && row.Count > 0)
						table.Rows.Add(row);
				}
				if (frame.Table != null && frame.Table.Rows.Count > 0 && !stack.Any(f => f.Table != null))
					doc.Tables.Add(frame.Table);
				if (frame.Tag == tag)
					break;
			}
		}

		private void Image(string src, Dictionary<string, string> attributes)
		{
			var data = new ImageData { Uri = src };
			try
			{
				Stream stream = null;
				var dataUri = Regex.Match(src, @"^data:image/[^;]+;base64,(.*)$", RegexOptions.Singleline);
				if (dataUri.Success)
					stream = new MemoryStream(Convert.FromBase64String(dataUri.Groups[1].Value));
				else
					stream = resolve?.Invoke(src);
				if (stream != null)
				{
					using (stream)
					{
						var ms = new MemoryStream();
						stream.CopyTo(ms);
						data.Bytes = ms.ToArray();
						data.Image = System.Drawing.Image.FromStream(new MemoryStream(data.Bytes));
					}
				}
			}
			catch (FormatException) { }
			catch (ArgumentException) { }
			catch (IOException) { }
			if (data.Image != null)
			{
				if (attributes.TryGetValue("width", out string w) && int.TryParse(w, out int width) && data.Image.Width > 0)
					data.ScaleX = width / (float)data.Image.Width;
				if (attributes.TryGetValue("height", out string h) && int.TryParse(h, out int height) && data.Image.Height > 0)
					data.ScaleY = height / (float)data.Image.Height;
			}
			elems.Add(new Elem { Ch = DocModel.ObjectChar, Fmt = Top.Char.Clone(), Image = data });
			paragraphHasContent = true;
		}

		private static ParagraphAlignment? Alignment(string value)
		{
			switch (value.Trim().ToLowerInvariant())
			{
				case "left": return ParagraphAlignment.Left;
				case "center": return ParagraphAlignment.Center;
				case "right": return ParagraphAlignment.Right;
				case "justify": return ParagraphAlignment.Justify;
			}
			return null;
		}

		internal static Color? ParseColor(string value)
		{
			value = value.Trim();
			var rgb = Regex.Match(value, @"^rgba?\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)");
			if (rgb.Success)
				return Color.FromArgb(Math.Min(255, int.Parse(rgb.Groups[1].Value)), Math.Min(255, int.Parse(rgb.Groups[2].Value)), Math.Min(255, int.Parse(rgb.Groups[3].Value)));
			if (Regex.IsMatch(value, @"^#[0-9a-fA-F]{3}$"))
				value = "#" + value[1] + value[1] + value[2] + value[2] + value[3] + value[3];
			try
			{
				var c = ColorTranslator.FromHtml(value);
				return c.IsEmpty ? (Color?)null : Color.FromArgb(c.A, c.R, c.G, c.B);
			}
			catch (Exception e) when (e is ArgumentException || e is FormatException)
			{
				return null;
			}
		}

		private static float? Length(string value, float? relativeTo)
		{
			var m = Regex.Match(value.Trim().ToLowerInvariant(), @"^(-?[0-9.]+)\s*(pt|px|em|%|in|cm|mm)?$");
			if (!m.Success || !float.TryParse(m.Groups[1].Value, NumberStyles.Float, CultureInfo.InvariantCulture, out float n))
				return null;
			switch (m.Groups[2].Value)
			{
				case "px": return n * 0.75f;
				case "em": return n * (relativeTo ?? 12f);
				case "%": return n / 100f * (relativeTo ?? 12f);
				case "in": return n * 72f;
				case "cm": return n * 72f / 2.54f;
				case "mm": return n * 72f / 25.4f;
				default: return n;
			}
		}

		private static void ApplyCss(string css, Frame frame)
		{
			var c = frame.Char;
			foreach (var declaration in css.Split(';'))
			{
				int colon = declaration.IndexOf(':');
				if (colon < 0)
					continue;
				string name = declaration.Substring(0, colon).Trim().ToLowerInvariant();
				string value = declaration.Substring(colon + 1).Replace("!important", string.Empty).Trim();
				string lower = value.ToLowerInvariant();
				switch (name)
				{
					case "font-family": c.FontName = value.Split(',')[0].Trim().Trim('\'', '"'); break;
					case "font-size":
						var size = Length(value, c.FontSize);
						if (size > 0) c.FontSize = (float)Math.Round(size.Value * 2) / 2;
						break;
					case "font-weight": c.Bold = lower == "bold" || lower == "bolder" || (int.TryParse(lower, out int weight) && weight >= 600); break;
					case "font-style": c.Italic = lower == "italic" || lower == "oblique"; break;
					case "text-decoration":
					case "text-decoration-line":
						c.Underline = lower.Contains("underline") ? UnderlineType.Single : (UnderlineType?)null;
						c.Strikeout = lower.Contains("line-through") ? StrikeoutType.Single : (StrikeoutType?)null;
						break;
					case "color": c.ForeColor = ParseColor(value) ?? c.ForeColor; break;
					case "background":
					case "background-color":
						var back = ParseColor(value.Split(' ')[0]);
						if (back.HasValue) c.BackColor = back;
						break;
					case "vertical-align":
						if (lower == "super") { c.Superscript = true; c.Subscript = null; }
						else if (lower == "sub") { c.Subscript = true; c.Superscript = null; }
						break;
					case "display": if (lower == "none") c.Hidden = true; break;
					case "text-transform": c.AllCaps = lower == "uppercase" ? true : (bool?)null; break;
					case "text-align": frame.Para.Alignment = Alignment(value) ?? frame.Para.Alignment; break;
					case "margin-left":
					case "padding-left":
						var left = Length(value, c.FontSize);
						if (left.HasValue && left.Value != 0) frame.Para.LeftIndent = left.Value * 300f / 72f;
						break;
					case "text-indent":
						var first = Length(value, c.FontSize);
						if (first.HasValue) frame.Para.FirstLineIndent = first.Value * 300f / 72f;
						break;
				}
			}
		}
	}
}
