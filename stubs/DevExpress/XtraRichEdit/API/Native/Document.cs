// Stand-in for DevExpress (no registry serves it): the document of a document server. Its text is
// the document's plain text with field codes and field results in place.
namespace DevExpress.XtraRichEdit.API.Native
{
	public interface Document
	{
		FieldCollection Fields { get; }

		string GetText(DocumentRange range);
	}
}
