// Stand-in for DevExpress (no registry serves it): the ZUGFeRD version an attached invoice follows.
namespace DevExpress.Pdf
{
	public enum PdfZugferdVersion
	{
		Version2_1
	}
}
