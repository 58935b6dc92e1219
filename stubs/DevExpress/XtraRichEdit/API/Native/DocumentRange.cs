// Stand-in for DevExpress (no registry serves it): a range of a document's text.
namespace DevExpress.XtraRichEdit.API.Native
{
	public class DocumentRange
	{
		internal DocumentRange(int start, int length, object owner = null)
		{
			Start = new DocumentPosition(start, owner);
			End = new DocumentPosition(start + length, owner);
			Length = length;
			Owner = owner;
		}

		/// <summary>The document the range was taken from (null for a document server's fields).</summary>
		internal object Owner { get; }

		public DocumentPosition Start { get; }
		public DocumentPosition End { get; }
		public int Length { get; }

		public bool Contains(DocumentPosition position) => position.ToInt() >= Start.ToInt() && position.ToInt() <= End.ToInt();

		public override string ToString() => $"{Start.ToInt()}+{Length}";
	}
}
