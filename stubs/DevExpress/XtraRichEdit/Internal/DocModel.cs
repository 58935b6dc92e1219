// Stand-in for DevExpress (no registry serves it): the in-memory model of a rich text document that
// the document server and the rich edit control work on. The text is a list of characters, each with
// its character formatting; '\n' is a paragraph mark (it carries the paragraph's formatting), '\v' a
// line break, '\uFFFC' an inline picture. The document always ends with a paragraph mark. Bookmarks,
// hyperlinks and table cells are ranges over the text that move with edits.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using DevExpress.XtraRichEdit.API.Native;

namespace DevExpress.XtraRichEdit.Internal
{
	internal sealed class CharFmt
	{
		public string FontName;
		public float? FontSize;
		public bool? Bold, Italic, Hidden, AllCaps, Subscript, Superscript, NoProof;
		public UnderlineType? Underline;
		public StrikeoutType? Strikeout;
		public Color? ForeColor, BackColor, UnderlineColor;
		public Model.LangInfo? Language;
		public CharacterStyle Style;

		public CharFmt Clone() => (CharFmt)MemberwiseClone();

		/// <summary>This format with the unset values taken from the defaults.</summary>
		public CharFmt Over(CharFmt d)
		{
			var r = Clone();
			r.FontName = FontName ?? d.FontName; r.FontSize = FontSize ?? d.FontSize;
			r.Bold = Bold ?? d.Bold; r.Italic = Italic ?? d.Italic; r.Hidden = Hidden ?? d.Hidden;
			r.AllCaps = AllCaps ?? d.AllCaps; r.Subscript = Subscript ?? d.Subscript;
			r.Superscript = Superscript ?? d.Superscript; r.NoProof = NoProof ?? d.NoProof;
			r.Underline = Underline ?? d.Underline; r.Strikeout = Strikeout ?? d.Strikeout;
			r.ForeColor = ForeColor ?? d.ForeColor; r.BackColor = BackColor ?? d.BackColor;
			r.UnderlineColor = UnderlineColor ?? d.UnderlineColor; r.Language = Language ?? d.Language;
			r.Style = Style ?? d.Style;
			return r;
		}

		public bool SameAs(CharFmt o) =>
			FontName == o.FontName && FontSize == o.FontSize && Bold == o.Bold && Italic == o.Italic &&
			Hidden == o.Hidden && AllCaps == o.AllCaps && Subscript == o.Subscript && Superscript == o.Superscript &&
			Underline == o.Underline && Strikeout == o.Strikeout && ForeColor == o.ForeColor &&
			BackColor == o.BackColor && UnderlineColor == o.UnderlineColor;
	}

	internal sealed class ParaFmt
	{
		public ParagraphAlignment? Alignment;
		public float? LeftIndent, FirstLineIndent, RightIndent;
		public bool? SuppressHyphenation;
		public int ListIndex = -1;
		public int ListLevel;

		public ParaFmt Clone() => (ParaFmt)MemberwiseClone();
	}

	internal sealed class ImageData
	{
		public byte[] Bytes;
		public Image Image;
		public string Uri;
		public float ScaleX = 1, ScaleY = 1;

		public ImageData Clone() => (ImageData)MemberwiseClone();
	}

	internal sealed class Elem
	{
		public char Ch;
		public CharFmt Fmt;
		public ParaFmt Para;
		public ImageData Image;

		public Elem Clone() => new Elem { Ch = Ch, Fmt = Fmt.Clone(), Para = Para?.Clone(), Image = Image };
	}

	/// <summary>A range that follows the edits: a bookmark, a hyperlink or a table cell.</summary>
	internal sealed class Span
	{
		public int Start, Length;
		/// <summary>Text inserted at the start goes into the range (table cells).</summary>
		public bool GrowAtStart;
		public string Name, Uri, Anchor, ToolTip, Target;
		// Table cell values.
		public int PreferredWidth;
		public WidthType PreferredWidthType;
		public TableBorderLineStyle BottomBorder = TableBorderLineStyle.None;
		public int ColSpan = 1;

		public int End => Start + Length;
		public Span Clone() => (Span)MemberwiseClone();
	}

	internal sealed class TableData
	{
		public List<List<Span>> Rows = new List<List<Span>>();
		public int PreferredWidth;
		public WidthType PreferredWidthType;
		public bool Borders = true;

		public IEnumerable<Span> Cells => Rows.SelectMany(r => r);
	}

	internal sealed class ListData
	{
		public NumberingFormat Format = NumberingFormat.Decimal;
		public int Start = 1;
		public string Display = "{0}.";
		public string FontName;

		/// <summary>The text of a list item's number ("3." for {0}.).</summary>
		public string Number(int number)
		{
			try
			{
				return string.Format(CultureInfo.InvariantCulture, Display ?? "{0}.", number);
			}
			catch (FormatException)
			{
				return number + ".";
			}
		}
	}

	internal sealed class DocModel
	{
		public const char ParagraphMark = '\n', LineBreak = '\v', ObjectChar = '\uFFFC';

		public List<Elem> Elems = new List<Elem>();
		public CharFmt DefaultChar = new CharFmt();
		public ParaFmt DefaultPara = new ParaFmt();
		public List<Span> Bookmarks = new List<Span>();
		public List<Span> Links = new List<Span>();
		public List<TableData> Tables = new List<TableData>();
		public List<ListData> Lists = new List<ListData>();

		/// <summary>Raised after each change of the text or its formatting.</summary>
		public event EventHandler Changed;

		public DocModel()
		{
			Elems.Add(NewMark(new ParaFmt()));
		}

		public int Length => Elems.Count;

		public bool IsEmpty => Elems.Count == 1 && Bookmarks.Count == 0 && Tables.Count == 0;

		public static Elem NewMark(ParaFmt para) => new Elem { Ch = ParagraphMark, Fmt = new CharFmt(), Para = para };

		public void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

		public IEnumerable<Span> AllSpans() => Bookmarks.Concat(Links).Concat(Tables.SelectMany(t => t.Cells));

		public void Clear()
		{
			Elems = new List<Elem> { NewMark(new ParaFmt()) };
			Bookmarks.Clear(); Links.Clear(); Tables.Clear(); Lists.Clear();
			OnChanged();
		}

		/// <summary>Positions past the final paragraph mark go before it.</summary>
		public int ClampInsert(int pos) => Math.Max(0, Math.Min(pos, Elems.Count - 1));

		public void CheckRange(int start, int length)
		{
			if (start < 0 || length < 0 || start + length > Elems.Count)
				throw new ArgumentOutOfRangeException(nameof(start), $"The range {start}+{length} is outside the document (length {Elems.Count}).");
		}

		public void InsertElems(int pos, IList<Elem> elems)
		{
			if (elems.Count == 0)
				return;
			pos = ClampInsert(pos);
			Elems.InsertRange(pos, elems);
			int n = elems.Count;
			foreach (var s in AllSpans())
			{
				if (pos < s.Start || (pos == s.Start && !s.GrowAtStart))
					s.Start += n;
				else if (pos < s.End || (pos == s.Start && s.GrowAtStart))
					s.Length += n;
			}
			OnChanged();
		}

		/// <summary>Characters of the text with the given format (the paragraph's mark format for marks).</summary>
		public List<Elem> MakeElems(string text, CharFmt fmt, ParaFmt para)
		{
			var list = new List<Elem>();
			text = (text ?? string.Empty).Replace("\r\n", "\n").Replace('\r', '\n');
			foreach (char c in text)
				list.Add(new Elem { Ch = c, Fmt = fmt.Clone(), Para = c == ParagraphMark ? para.Clone() : null });
			return list;
		}

		public void Delete(int start, int length)
		{
			CheckRange(start, length);
			// The final paragraph mark stays.
			if (start + length == Elems.Count)
				length--;
			if (length <= 0)
				return;
			Elems.RemoveRange(start, length);
			int end = start + length;
			foreach (var s in AllSpans())
			{
				int sEnd = s.End;
				int newStart = s.Start <= start ? s.Start : Math.Max(start, s.Start - length);
				int newEnd = sEnd <= start ? sEnd : Math.Max(start, sEnd - length);
				s.Start = newStart;
				s.Length = newEnd - newStart;
			}
			OnChanged();
		}

		public string GetText(int start, int length)
		{
			CheckRange(start, length);
			var sb = new StringBuilder();
			for (int i = start; i < start + length; i++)
			{
				char c = Elems[i].Ch;
				if (c == ParagraphMark)
				{
					// A paragraph mark that ends the range gives no line break.
					if (i < start + length - 1)
						sb.Append("\r\n");
				}
				else if (c == LineBreak)
					sb.Append("\r\n");
				else if (c != ObjectChar)
					sb.Append(c);
			}
			return sb.ToString();
		}

		/// <summary>The format of new text typed at the position: that of the character before it.</summary>
		public CharFmt FormatAt(int pos)
		{
			pos = ClampInsert(pos);
			for (int i = pos - 1; i >= 0; i--)
				if (Elems[i].Ch != ParagraphMark)
					return Elems[i].Fmt.Clone();
				else
					break;
			return Elems[pos].Fmt.Clone();
		}

		// Paragraphs: index i runs from the character after the (i-1)th mark to the ith mark inclusive.
		public List<int> MarkPositions()
		{
			var marks = new List<int>();
			for (int i = 0; i < Elems.Count; i++)
				if (Elems[i].Ch == ParagraphMark)
					marks.Add(i);
			return marks;
		}

		public int ParagraphIndexAt(int pos)
		{
			pos = Math.Max(0, Math.Min(pos, Elems.Count - 1));
			int index = 0;
			for (int i = 0; i < pos; i++)
				if (Elems[i].Ch == ParagraphMark)
					index++;
			return index;
		}

		public void ParagraphBounds(int index, out int start, out int length)
		{
			var marks = MarkPositions();
			if (index < 0 || index >= marks.Count)
				throw new ArgumentOutOfRangeException(nameof(index));
			start = index == 0 ? 0 : marks[index - 1] + 1;
			length = marks[index] - start + 1;
		}

		public ParaFmt ParagraphFormat(int index)
		{
			var marks = MarkPositions();
			return Elems[marks[index]].Para;
		}

		/// <summary>
		/// Inserts the content of another document at the position. The other document's final
		/// paragraph mark goes in only when asked.
		/// </summary>
		public int InsertModel(int pos, DocModel other, bool withFinalMark, CharFmt matchFormat)
		{
			pos = ClampInsert(pos);
			int count = other.Elems.Count - (withFinalMark ? 0 : 1);
			var elems = new List<Elem>();
			for (int i = 0; i < count; i++)
			{
				var e = other.Elems[i].Clone();
				if (matchFormat != null)
					e.Fmt = matchFormat.Clone();
				else
					e.Fmt = e.Fmt.Over(other.DefaultChar);
				if (e.Para != null && e.Para.ListIndex >= 0)
					e.Para.ListIndex += Lists.Count;
				elems.Add(e);
			}
			Lists.AddRange(other.Lists);
			InsertElems(pos, elems);
			foreach (var s in other.Bookmarks)
				Bookmarks.Add(Moved(s, pos, count));
			foreach (var s in other.Links)
				Links.Add(Moved(s, pos, count));
			foreach (var t in other.Tables)
			{
				var copy = new TableData { PreferredWidth = t.PreferredWidth, PreferredWidthType = t.PreferredWidthType, Borders = t.Borders };
				foreach (var row in t.Rows)
					copy.Rows.Add(row.Select(c => Moved(c, pos, count)).ToList());
				Tables.Add(copy);
			}
			OnChanged();
			return count;
		}

		private static Span Moved(Span s, int pos, int count)
		{
			var c = s.Clone();
			int end = Math.Min(s.End, count) + pos;
			c.Start = Math.Min(s.Start, count) + pos;
			c.Length = Math.Max(0, end - c.Start);
			return c;
		}

		/// <summary>The plain text: paragraphs separated by CR LF (no line break after the last).</summary>
		public string PlainText => GetText(0, Elems.Count);

		public void SetPlainText(string text)
		{
			Clear();
			var para = DefaultPara.Clone();
			InsertElems(0, MakeElems(text, new CharFmt(), para));
		}

		public TableData TableOf(int pos, out Span cell)
		{
			foreach (var t in Tables)
				foreach (var c in t.Cells)
					if (pos >= c.Start && pos < c.End)
					{
						cell = c;
						return t;
					}
			cell = null;
			return null;
		}
	}
}

namespace DevExpress.XtraRichEdit.Internal
{
	internal static class DocModelCopy
	{
		/// <summary>A new document with copies of the characters of the range (and its bookmarks and links).</summary>
		public static DocModel Extract(this DocModel model, int start, int length)
		{
			model.CheckRange(start, length);
			var copy = new DocModel { DefaultChar = model.DefaultChar.Clone(), DefaultPara = model.DefaultPara.Clone() };
			copy.Elems.InsertRange(0, model.Elems.GetRange(start, length).Select(e => e.Clone()));
			copy.Lists.AddRange(model.Lists);
			int end = start + length;
			foreach (var s in model.Bookmarks.Where(s => s.Start >= start && s.End <= end))
				copy.Bookmarks.Add(Shift(s, start));
			foreach (var s in model.Links.Where(s => s.Start >= start && s.End <= end))
				copy.Links.Add(Shift(s, start));
			return copy;
		}

		private static Span Shift(Span s, int start)
		{
			var c = s.Clone();
			c.Start -= start;
			return c;
		}

		/// <summary>Takes over the content of another document; the defaults stay.</summary>
		public static void Assign(this DocModel model, DocModel other)
		{
			model.Elems = other.Elems;
			model.Bookmarks = other.Bookmarks;
			model.Links = other.Links;
			model.Tables = other.Tables;
			model.Lists = other.Lists;
			model.OnChanged();
		}
	}
}
