// Stand-in for DevExpress (no registry serves it): collects drawing operations in world units
// (top-left origin) and renders them onto a page with PDFsharp.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using PdfSharp.Drawing;

namespace DevExpress.Pdf
{
	public class PdfGraphics : IDisposable
	{
		private readonly List<KeyValuePair<byte[], RectangleF>> images = new List<KeyValuePair<byte[], RectangleF>>();

		internal PdfGraphics()
		{
		}

		public void DrawImage(Image image, RectangleF bounds)
		{
			// The image is copied now, so the caller may dispose it before the graphics are placed.
			using (var stream = new MemoryStream())
			{
				image.Save(stream, ImageFormat.Png);
				images.Add(new KeyValuePair<byte[], RectangleF>(stream.ToArray(), bounds));
			}
		}

		/// <summary>
		/// Draws the collected operations over the page's content; world units are converted to
		/// points with the given resolutions.
		/// </summary>
		public void AddToPageForeground(PdfPage page, float dpiX, float dpiY)
		{
			double scaleX = 72.0 / dpiX, scaleY = 72.0 / dpiY;
			using (var graphics = XGraphics.FromPdfPage(page.Inner, XGraphicsPdfPageOptions.Append))
			{
				foreach (var item in images)
				{
					using (var stream = new MemoryStream(item.Key))
					using (var image = XImage.FromStream(stream))
					{
						var r = item.Value;
						graphics.DrawImage(image, r.X * scaleX, r.Y * scaleY, r.Width * scaleX, r.Height * scaleY);
					}
				}
			}
		}

		public void Dispose()
		{
			images.Clear();
		}
	}
}
