// Stand-in for DevExpress (no registry serves it): a page of a PdfDocumentProcessor's document,
// backed by a PDFsharp page.
namespace DevExpress.Pdf
{
	public class PdfPage
	{
		internal PdfPage(PdfSharp.Pdf.PdfPage page)
		{
			Inner = page;
		}

		internal PdfSharp.Pdf.PdfPage Inner { get; }
	}
}
