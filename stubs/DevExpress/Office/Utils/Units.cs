// Stand-in for DevExpress (no registry serves it): conversions between pixels and document units
// (1/300 inch).
using System.Drawing;

namespace DevExpress.Office.Utils
{
	public static class Units
	{
		public static Point PixelsToDocuments(Point point, float dpiX, float dpiY) =>
			new Point((int)(point.X * 300f / dpiX), (int)(point.Y * 300f / dpiY));

		public static Point DocumentsToPixels(Point point, float dpiX, float dpiY) =>
			new Point((int)(point.X * dpiX / 300f), (int)(point.Y * dpiY / 300f));
	}
}
