// Stand-in for DevExpress (no registry serves it): where a new signature field goes.
namespace DevExpress.Pdf
{
	public class PdfSignatureFieldInfo
	{
		/// <param name="pageNumber">1-based page number.</param>
		public PdfSignatureFieldInfo(int pageNumber)
		{
			PageNumber = pageNumber;
		}

		internal int PageNumber { get; }

		public PdfRectangle SignatureBounds { get; set; }
	}
}
