// Stand-in for DevExpress (no registry serves it): the file formats of rich text documents.
namespace DevExpress.XtraRichEdit
{
	public enum DocumentFormat
	{
		Undefined = 0,
		Rtf,
		OpenXml,
		/// <summary>Binary Word 97-2003; this stand-in can neither read nor write it.</summary>
		Doc,
		Html,
		PlainText
	}
}
