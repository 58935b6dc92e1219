// Stand-in for DevExpress (no registry serves it): a range of a document's text.
namespace DevExpress.XtraRichEdit.API.Native
{
	public class DocumentRange
	{
		internal DocumentRange(int start, int length)
		{
			Start = start;
			Length = length;
		}

		internal int Start { get; }
		internal int Length { get; }
	}
}
