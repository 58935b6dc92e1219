/*
 * Checks that ZugFerdUtils can attach invoice XML to a PDF and read the same text back, and that a
 * PDF without the attachment gives null.
 */
using System.IO;
using PdfSharp.Pdf;
using Xunit;

namespace Nortavex.DocumentServer.Tests
{
	public class ZugFerdUtilsTests
	{
		/// <summary>
		/// The note holds non-ASCII letters, so the round trip also checks that the text encoding
		/// is kept.
		/// </summary>
		private const string InvoiceXml = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><rsm:CrossIndustryInvoice xmlns:rsm=\"urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100\"><Note>Grüße</Note></rsm:CrossIndustryInvoice>";

		[Fact]
		public void Attached_invoice_xml_is_found_again()
		{
			var withInvoice = ZugFerdUtils.AttachXmlToPdfA(EmptyPdf(), InvoiceXml);

			Assert.Equal(InvoiceXml, ZugFerdUtils.GetXmlFromPdfA(withInvoice));
		}

		[Fact]
		public void A_pdf_without_invoice_attachment_gives_null()
		{
			Assert.Null(ZugFerdUtils.GetXmlFromPdfA(EmptyPdf()));
		}

		/// <summary>
		/// Saves a blank one-page PDF into memory; false leaves the stream open so its bytes can be
		/// read.
		/// </summary>
		private static byte[] EmptyPdf()
		{
			using (var document = new PdfDocument())
			using (var stream = new MemoryStream())
			{
				document.AddPage();
				document.Save(stream, false);
				return stream.ToArray();
			}
		}
	}
}
