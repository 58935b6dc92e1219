// Stand-in for DevExpress (no registry serves it): a position in a document's text.
using System;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class DocumentPosition : IComparable<DocumentPosition>
	{
		private readonly int position;

		internal DocumentPosition(int position, object owner = null)
		{
			this.position = position;
			Owner = owner;
		}

		internal object Owner { get; }

		public int ToInt() => position;

		public int CompareTo(DocumentPosition other) => position.CompareTo(other.position);

		public override bool Equals(object obj) => obj is DocumentPosition p && p.position == position;

		public override int GetHashCode() => position;

		public override string ToString() => position.ToString();
	}
}
