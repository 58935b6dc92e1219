// Stand-in for DevExpress (no registry serves it): a field of a document (its code range, e.g.
// " MERGEFIELD Name ").
namespace DevExpress.XtraRichEdit.API.Native
{
	public class Field
	{
		internal Field(DocumentRange codeRange)
		{
			CodeRange = codeRange;
		}

		public DocumentRange CodeRange { get; }
	}
}
