// Stand-in for DevExpress (no registry serves it): creates, loads, edits and saves PDF documents;
// the PDF work is handed on to PDFsharp.
using System;
using System.Collections.Generic;
using System.IO;
using DevExpress.Pdf.Native;
using PdfSharp.Pdf.IO;

namespace DevExpress.Pdf
{
	public class PdfDocumentProcessor : IDisposable
	{
		private PdfSharp.Pdf.PdfDocument inner;

		public PdfDocument Document { get; private set; }

		public void CreateEmptyDocument()
		{
			SetDocument(new PdfSharp.Pdf.PdfDocument());
		}

		public void LoadDocument(Stream stream)
		{
			// PDFsharp needs a seekable stream; the caller's stream is read once and left open.
			var buffer = new MemoryStream();
			stream.CopyTo(buffer);
			buffer.Position = 0;
			SetDocument(PdfReader.Open(buffer, PdfDocumentOpenMode.Modify));
		}

		public PdfPage AddNewPage(PdfRectangle mediaBox)
		{
			var page = RequireDocument().AddPage();
			page.MediaBox = new PdfSharp.Pdf.PdfRectangle(new PdfSharp.Drawing.XPoint(mediaBox.Left, mediaBox.Bottom), new PdfSharp.Drawing.XPoint(mediaBox.Right, mediaBox.Top));
			return new PdfPage(page);
		}

		public PdfGraphics CreateGraphics()
		{
			return new PdfGraphics();
		}

		public void SaveDocument(string path)
		{
			using (var file = new FileStream(path, FileMode.Create, FileAccess.Write))
			{
				SaveDocument(file);
			}
		}

		public void SaveDocument(Stream stream)
		{
			var document = RequireDocument();
			if (Document.Xmp == null)
			{
				document.Save(stream, false);
				return;
			}
			// When XMP is set, the saved file ends with an incremental update section that swaps
			// in the document's XMP; DevExpress instead writes its metadata into one complete
			// save.
			byte[] saved;
			using (var buffer = new MemoryStream())
			{
				document.Save(buffer, false);
				saved = buffer.ToArray();
			}
			// The document's own XMP replaces the one PDFsharp wrote, in an incremental update.
			using (var reopened = PdfReader.Open(new MemoryStream(saved, false), PdfDocumentOpenMode.ReadOnly))
			{
				var metadata = new PdfSharp.Pdf.PdfDictionary(reopened);
				metadata.Elements.SetName("/Type", "/Metadata");
				metadata.Elements.SetName("/Subtype", "/XML");
				metadata.CreateStream(Document.Xmp);
				reopened.Internals.AddObject(metadata);
				var catalog = reopened.Internals.Catalog;
				catalog.Elements.SetReference("/Metadata", metadata);
				saved = PdfIncrementalUpdate.Append(saved, reopened, new List<PdfSharp.Pdf.PdfObject> { metadata, catalog });
			}
			stream.Write(saved, 0, saved.Length);
		}

		public void Dispose()
		{
			inner?.Dispose();
			inner = null;
			Document = null;
		}

		private void SetDocument(PdfSharp.Pdf.PdfDocument document)
		{
			inner?.Dispose();
			inner = document;
			Document = new PdfDocument(document);
		}

		private PdfSharp.Pdf.PdfDocument RequireDocument()
		{
			if (inner == null)
				throw new InvalidOperationException("No document is loaded; call CreateEmptyDocument or LoadDocument first.");
			return inner;
		}
	}
}
