// Stand-in for DevExpress (no registry serves it): the hyperlinks of a document.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class Hyperlink
	{
		private readonly NativeDocument document;

		internal Hyperlink(NativeDocument document, Span span)
		{
			this.document = document;
			Span = span;
		}

		internal Span Span { get; }

		public DocumentRange Range => document.NewRange(Span.Start, Span.Length);
		public string NavigateUri { get => Span.Uri ?? string.Empty; set { Span.Uri = value; document.Model.OnChanged(); } }
		public string Anchor { get => Span.Anchor ?? string.Empty; set { Span.Anchor = value; document.Model.OnChanged(); } }
		public string ToolTip { get => Span.ToolTip ?? string.Empty; set { Span.ToolTip = value; document.Model.OnChanged(); } }
		public string Target { get => Span.Target ?? string.Empty; set { Span.Target = value; document.Model.OnChanged(); } }

		public override bool Equals(object obj) => obj is Hyperlink h && h.Span == Span;

		public override int GetHashCode() => Span.GetHashCode();
	}

	public class HyperlinkCollection : IEnumerable<Hyperlink>
	{
		private readonly NativeDocument document;

		internal HyperlinkCollection(NativeDocument document)
		{
			this.document = document;
		}

		private List<Span> Spans => document.Model.Links;

		public Hyperlink Create(DocumentRange range)
		{
			document.Model.CheckRange(range.Start.ToInt(), range.Length);
			// A new link replaces the links it overlaps.
			Spans.RemoveAll(s => s.Start < range.End.ToInt() && range.Start.ToInt() < s.End);
			var span = new Span { Start = range.Start.ToInt(), Length = range.Length };
			Spans.Add(span);
			Spans.Sort((a, b) => a.Start.CompareTo(b.Start));
			document.Model.OnChanged();
			return new Hyperlink(document, span);
		}

		public Hyperlink Create(DocumentPosition start, int length) => Create(document.NewRange(start.ToInt(), length));

		/// <summary>Removes the link; its text stays.</summary>
		public void Remove(Hyperlink hyperlink)
		{
			Spans.Remove(hyperlink.Span);
			document.Model.OnChanged();
		}

		public IEnumerator<Hyperlink> GetEnumerator() => Spans.ToList().Select(s => new Hyperlink(document, s)).GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}
