// Stand-in for DevExpress (no registry serves it): a field found while reading a document.
namespace DevExpress.XtraRichEdit.Internal
{
	internal class FieldSpan
	{
		public int CodeStart;
		public int CodeLength = -1;
	}
}
