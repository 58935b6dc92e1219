// Stand-in for DevExpress (no registry serves it): standard page sizes in points.
namespace DevExpress.Pdf
{
	public static class PdfPaperSize
	{
		// ISO 216 A4: 210 x 297 mm.
		public static PdfRectangle A4 => new PdfRectangle(0, 0, 595, 842);
	}
}
