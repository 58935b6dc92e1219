// Stand-in for DevExpress (no registry serves it): the paragraphs of a document.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class Paragraph
	{
		private readonly NativeDocument document;

		internal Paragraph(NativeDocument document, int index)
		{
			this.document = document;
			Index = index;
		}

		public int Index { get; }

		private ParaFmt Format => document.Model.ParagraphFormat(Index);

		public DocumentRange Range
		{
			get
			{
				document.Model.ParagraphBounds(Index, out int start, out int length);
				return document.NewRange(start, length);
			}
		}

		public ParagraphAlignment Alignment
		{
			get => Format.Alignment ?? document.Model.DefaultPara.Alignment ?? ParagraphAlignment.Left;
			set { Format.Alignment = value; document.Model.OnChanged(); }
		}

		public float LeftIndent
		{
			get => Format.LeftIndent ?? document.Model.DefaultPara.LeftIndent ?? 0;
			set { Format.LeftIndent = value; document.Model.OnChanged(); }
		}

		public int ListIndex
		{
			get => Format.ListIndex;
			set { Format.ListIndex = value; document.Model.OnChanged(); }
		}

		public int ListLevel
		{
			get => Format.ListLevel;
			set { Format.ListLevel = value; document.Model.OnChanged(); }
		}

		public override bool Equals(object obj) => obj is Paragraph p && p.document == document && p.Index == Index;

		public override int GetHashCode() => Index;
	}

	public class ReadOnlyParagraphCollection : IEnumerable<Paragraph>
	{
		private readonly List<Paragraph> items;

		internal ReadOnlyParagraphCollection(List<Paragraph> items)
		{
			this.items = items;
		}

		public int Count => items.Count;
		public Paragraph this[int index] => items[index];
		public IEnumerator<Paragraph> GetEnumerator() => items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
	}

	public class ParagraphCollection : IEnumerable<Paragraph>, ICollection
	{
		private readonly NativeDocument document;

		internal ParagraphCollection(NativeDocument document)
		{
			this.document = document;
		}

		public int Count => document.Model.MarkPositions().Count;

		public Paragraph this[int index] => new Paragraph(document, index);

		public Paragraph Get(DocumentPosition position) => new Paragraph(document, document.Model.ParagraphIndexAt(position.ToInt()));

		public ReadOnlyParagraphCollection Get(DocumentRange range)
		{
			int first = document.Model.ParagraphIndexAt(range.Start.ToInt());
			int last = document.Model.ParagraphIndexAt(range.Length > 0 ? range.End.ToInt() - 1 : range.Start.ToInt());
			return new ReadOnlyParagraphCollection(Enumerable.Range(first, last - first + 1).Select(i => new Paragraph(document, i)).ToList());
		}

		/// <summary>Adds an empty paragraph at the end of the document.</summary>
		public Paragraph Append()
		{
			var model = document.Model;
			var para = model.ParagraphFormat(Count - 1).Clone();
			model.InsertElems(model.Length - 1, new List<Elem> { new Elem { Ch = DocModel.ParagraphMark, Fmt = model.FormatAt(model.Length - 1), Para = para } });
			return this[Count - 1];
		}

		/// <summary>Splits the paragraph at the position; gives the paragraph that follows the new mark.</summary>
		public Paragraph Insert(DocumentPosition position)
		{
			var model = document.Model;
			int pos = model.ClampInsert(position.ToInt());
			int index = model.ParagraphIndexAt(pos);
			var para = model.ParagraphFormat(index).Clone();
			model.InsertElems(pos, new List<Elem> { new Elem { Ch = DocModel.ParagraphMark, Fmt = model.FormatAt(pos), Para = para } });
			return this[index + 1];
		}

		public IEnumerator<Paragraph> GetEnumerator() => Enumerable.Range(0, Count).Select(i => this[i]).GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
		void ICollection.CopyTo(System.Array array, int index) => this.ToArray().CopyTo(array, index);
		bool ICollection.IsSynchronized => false;
		object ICollection.SyncRoot => this;
	}

	public static class DocumentHelper
	{
		public static int GetParagraphStart(Paragraph paragraph) => paragraph.Range.Start.ToInt();
	}
}
