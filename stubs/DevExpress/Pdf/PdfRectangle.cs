// Stand-in for DevExpress (no registry serves it): a rectangle in PDF user space (points, origin
// bottom left).
namespace DevExpress.Pdf
{
	public class PdfRectangle
	{
		public PdfRectangle(double left, double bottom, double right, double top)
		{
			Left = left;
			Bottom = bottom;
			Right = right;
			Top = top;
		}

		public double Left { get; }
		public double Bottom { get; }
		public double Right { get; }
		public double Top { get; }
		public double Width => Right - Left;
		public double Height => Top - Bottom;
	}
}
