// Stand-in for DevExpress (no registry serves it): the ZUGFeRD profile of an attached invoice.
namespace DevExpress.Pdf
{
	public enum PdfZugferdConformanceLevel
	{
		Extended
	}
}
