// Stand-in for DevExpress (no registry serves it): the bookmarks of a document.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class Bookmark
	{
		private readonly NativeDocument document;

		internal Bookmark(NativeDocument document, Span span)
		{
			this.document = document;
			Span = span;
		}

		internal Span Span { get; }

		public string Name => Span.Name;

		public DocumentRange Range => document.NewRange(Span.Start, Span.Length);

		public override bool Equals(object obj) => obj is Bookmark b && b.Span == Span;

		public override int GetHashCode() => Span.GetHashCode();
	}

	public class BookmarkCollection : IEnumerable<Bookmark>
	{
		private readonly NativeDocument document;

		internal BookmarkCollection(NativeDocument document)
		{
			this.document = document;
		}

		private List<Span> Spans => document.Model.Bookmarks;

		public int Count => Spans.Count;

		public Bookmark this[int index] => new Bookmark(document, Spans[index]);

		public Bookmark this[string name] => Spans.Where(s => s.Name == name).Select(s => new Bookmark(document, s)).FirstOrDefault();

		public Bookmark Create(DocumentRange range, string name)
		{
			document.Model.CheckRange(range.Start.ToInt(), range.Length);
			if (Spans.Any(s => s.Name == name))
				throw new ArgumentException($"The document already has a bookmark named '{name}'.", nameof(name));
			var span = new Span { Name = name, Start = range.Start.ToInt(), Length = range.Length };
			Spans.Add(span);
			document.Model.OnChanged();
			return new Bookmark(document, span);
		}

		public Bookmark Create(DocumentPosition start, int length, string name) => Create(document.NewRange(start.ToInt(), length), name);

		public void Remove(Bookmark bookmark)
		{
			Spans.Remove(bookmark.Span);
			document.Model.OnChanged();
		}

		/// <summary>Selects the bookmarked text.</summary>
		public void Select(Bookmark bookmark) => document.Selection = bookmark.Range;

		public IEnumerator<Bookmark> GetEnumerator() => Spans.ToList().Select(s => new Bookmark(document, s)).GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}
