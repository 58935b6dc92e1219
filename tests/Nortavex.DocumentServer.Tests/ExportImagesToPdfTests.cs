/*
 * Checks that ExportImagesToPdf writes one A4 page per image page, each page holding its image.
 */
using System.Drawing;
using System.Linq;
using PdfSharp.Pdf.IO;
using Xunit;

namespace Nortavex.DocumentServer.Tests
{
	public class ExportImagesToPdfTests
	{
		[Fact]
		public void Every_image_page_becomes_an_A4_page_with_the_image()
		{
			using (var files = new TestFiles())
			{
				var pdf = files.PathOf("scan.pdf");

				// One single-page PNG plus a two-page TIFF give the three pages asserted below.
				DocumentServer.ExportImagesToPdf(pdf, new[]
				{
					files.Png("one.png", 30, 40, Color.Red),
					files.Tiff("two.tif", 30, 40, Color.Lime, Color.Blue)
				});

				using (var document = PdfReader.Open(pdf, PdfDocumentOpenMode.ReadOnly))
				{
					Assert.Equal(3, document.PageCount);
					foreach (var page in document.Pages.Cast<PdfSharp.Pdf.PdfPage>())
					{
						// A4 is 595 by 842 points, and precision 0 compares after rounding.
						Assert.Equal(595, page.Width.Point, 0);
						Assert.Equal(842, page.Height.Point, 0);
						var xObjects = page.Resources.Elements.GetDictionary("/XObject");
						// Resolves each XObject reference and requires exactly one whose subtype
						// is /Image.
						Assert.Single(xObjects.Elements.Values.Select(v => ((PdfSharp.Pdf.Advanced.PdfReference)v).Value)
							.Cast<PdfSharp.Pdf.PdfDictionary>().Where(x => x.Elements.GetName("/Subtype") == "/Image"));
					}
				}
			}
		}
	}
}
