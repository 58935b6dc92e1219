/*
 * Reads and writes the invoice XML that ZUGFeRD, Factur-X and XRechnung PDFs carry as a file
 * attachment. GetXmlFromPdfA returns the text of a text/xml attachment with a known name, or null;
 * AttachXmlToPdfA embeds the given XML and returns the saved PDF bytes.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using DevExpress.Pdf;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.DocumentServer
{
	public class ZugFerdUtils
	{
		/// <summary>
		/// Compared case-insensitively, so the first and last entries match the same files.
		/// </summary>
		private static readonly string[] zugferdAttachmentFileNames =
		{ "zugferd-invoice.xml", "factur-x.xml", "xrechnung.xml", "ZUGFeRD-invoice.xml" }; 

		public static string GetXmlFromPdfA(byte[] PdfFile)
		{
			using (MemoryStream stream = new MemoryStream(PdfFile))
			using (PdfDocumentProcessor pdfProcessor = new PdfDocumentProcessor())
			{
				pdfProcessor.LoadDocument(stream);

				PdfFileAttachment attachment = null;
				if (pdfProcessor.Document != null && pdfProcessor.Document.FileAttachments != null)
				{
					foreach (PdfFileAttachment existingAttachment in pdfProcessor.Document.FileAttachments) {
						// There is no break, so when several attachments qualify, the last one
						// wins.
						if ("text/xml".Equals(existingAttachment.MimeType, System.StringComparison.InvariantCultureIgnoreCase) && zugferdAttachmentFileNames.Any(x => x.Equals(existingAttachment.FileName,StringComparison.InvariantCultureIgnoreCase))) {
							attachment = existingAttachment;
						}
					}
				}

				if (attachment != null)
				{
					var fileContents = attachment.Data;
					return Encoding.UTF8.GetString(fileContents);
				}
				else
				{
					return null;
				}
			}
		}

		public static byte[] AttachXmlToPdfA(byte[] PdfFile, string xml)
		{
			using (MemoryStream stream = new MemoryStream(PdfFile))
			using (PdfDocumentProcessor pdfProcessor = new PdfDocumentProcessor())
			{
				pdfProcessor.LoadDocument(stream);

				// Encoded as UTF-8 without a byte order mark and attached as ZUGFeRD 2.1 at the
				// Extended level.
				pdfProcessor.Document.AttachZugferdInvoice(new UTF8Encoding(false).GetBytes(xml), PdfZugferdVersion.Version2_1, PdfZugferdConformanceLevel.Extended);

				using (MemoryStream outputStream = new MemoryStream())
				{
					pdfProcessor.SaveDocument(outputStream);
					return outputStream.ToArray();
				}
			}
		}
	}
}
