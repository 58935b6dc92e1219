// Stand-in for DevExpress (no registry serves it): the document of a PdfDocumentProcessor: its
// embedded files and the ZUGFeRD / Factur-X invoice attachment, written into the PDFsharp
// document's catalog (EmbeddedFiles name tree, /AF) and its XMP metadata.
using System;
using System.Collections.Generic;
using System.Text;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using SharpDocument = PdfSharp.Pdf.PdfDocument;

namespace DevExpress.Pdf
{
	public class PdfDocument
	{
		private readonly SharpDocument inner;

		internal PdfDocument(SharpDocument document)
		{
			inner = document;
		}

		/// <summary>
		/// The files in the catalog's EmbeddedFiles name tree, read at each call.
		/// </summary>
		public IList<PdfFileAttachment> FileAttachments
		{
			get
			{
				var result = new List<PdfFileAttachment>();
				var names = inner.Internals.Catalog.Elements.GetDictionary("/Names");
				var tree = names?.Elements.GetDictionary("/EmbeddedFiles");
				if (tree != null)
					CollectAttachments(tree, result);
				return result;
			}
		}

		/// <summary>
		/// Embeds the invoice XML under the file name of the ZUGFeRD version, relates it to the
		/// document (/AF, relationship Alternative) and declares it in the XMP metadata.
		/// </summary>
		public void AttachZugferdInvoice(byte[] xml, PdfZugferdVersion version, PdfZugferdConformanceLevel conformanceLevel)
		{
			string fileName, fxVersion;
			switch (version)
			{
				case PdfZugferdVersion.Version2_1:
					fileName = "factur-x.xml";
					fxVersion = "1.0";
					break;
				default:
					throw new ArgumentOutOfRangeException(nameof(version));
			}
			string level = conformanceLevel.ToString().ToUpperInvariant();

			var catalog = inner.Internals.Catalog;

			var embeddedFile = new PdfDictionary(inner);
			embeddedFile.Elements.SetName("/Type", "/EmbeddedFile");
			embeddedFile.Elements.SetName("/Subtype", "/text/xml");
			var parameters = new PdfDictionary(inner);
			parameters.Elements.SetInteger("/Size", xml.Length);
			parameters.Elements.SetDateTime("/ModDate", DateTime.Now);
			embeddedFile.Elements["/Params"] = parameters;
			embeddedFile.CreateStream(xml);
			inner.Internals.AddObject(embeddedFile);

			var fileSpec = new PdfDictionary(inner);
			fileSpec.Elements.SetName("/Type", "/Filespec");
			fileSpec.Elements["/F"] = new PdfString(fileName);
			fileSpec.Elements["/UF"] = new PdfString(fileName, PdfStringEncoding.Unicode);
			fileSpec.Elements["/Desc"] = new PdfString("Factur-X/ZUGFeRD Invoice");
			fileSpec.Elements.SetName("/AFRelationship", "/Alternative");
			var ef = new PdfDictionary(inner);
			ef.Elements.SetReference("/F", embeddedFile);
			ef.Elements.SetReference("/UF", embeddedFile);
			fileSpec.Elements["/EF"] = ef;
			inner.Internals.AddObject(fileSpec);

			AddToEmbeddedFiles(catalog, fileName, fileSpec);

			var af = catalog.Elements.GetArray("/AF");
			if (af == null)
			{
				af = new PdfArray(inner);
				catalog.Elements["/AF"] = af;
			}
			af.Elements.Add(fileSpec.Reference);

			// PDFsharp writes its own XMP on every save; this one is added after the save.
			Xmp = Encoding.UTF8.GetBytes(BuildXmp(fileName, fxVersion, level));
		}

		/// <summary>XMP metadata that replaces PDFsharp's when the document is saved.</summary>
		internal byte[] Xmp { get; private set; }

		private void AddToEmbeddedFiles(PdfDictionary catalog, string fileName, PdfDictionary fileSpec)
		{
			var names = catalog.Elements.GetDictionary("/Names");
			if (names == null)
			{
				names = new PdfDictionary(inner);
				catalog.Elements["/Names"] = names;
			}
			var tree = names.Elements.GetDictionary("/EmbeddedFiles");
			if (tree == null)
			{
				tree = new PdfDictionary(inner);
				names.Elements["/EmbeddedFiles"] = tree;
			}
			if (tree.Elements.ContainsKey("/Kids"))
				throw new NotSupportedException("Embedded files kept in a name tree with intermediate nodes are not supported.");
			var array = tree.Elements.GetArray("/Names");
			if (array == null)
			{
				array = new PdfArray(inner);
				tree.Elements["/Names"] = array;
			}
			// A leaf keeps its keys sorted; an entry of the same name is replaced.
			int index = 0;
			for (; index + 1 < array.Elements.Count; index += 2)
			{
				int cmp = string.CompareOrdinal(array.Elements.GetString(index), fileName);
				if (cmp == 0)
				{
					array.Elements[index + 1] = fileSpec.Reference;
					return;
				}
				if (cmp > 0)
					break;
			}
			array.Elements.Insert(index, new PdfString(fileName));
			array.Elements.Insert(index + 1, fileSpec.Reference);
		}

		private static void CollectAttachments(PdfDictionary node, List<PdfFileAttachment> result)
		{
			var kids = node.Elements.GetArray("/Kids");
			if (kids != null)
			{
				for (int i = 0; i < kids.Elements.Count; i++)
				{
					var kid = kids.Elements.GetDictionary(i);
					if (kid != null)
						CollectAttachments(kid, result);
				}
			}
			var names = node.Elements.GetArray("/Names");
			if (names == null)
				return;
			for (int i = 0; i + 1 < names.Elements.Count; i += 2)
			{
				var fileSpec = names.Elements.GetDictionary(i + 1);
				var ef = fileSpec?.Elements.GetDictionary("/EF");
				var file = ef?.Elements.GetDictionary("/UF") ?? ef?.Elements.GetDictionary("/F");
				if (file == null)
					continue;
				string fileName = fileSpec.Elements.GetString("/UF");
				if (string.IsNullOrEmpty(fileName))
					fileName = fileSpec.Elements.GetString("/F");
				if (string.IsNullOrEmpty(fileName))
					fileName = names.Elements.GetString(i);
				string mimeType = file.Elements.GetName("/Subtype");
				mimeType = string.IsNullOrEmpty(mimeType) ? null : PdfName.RemoveSlash(mimeType).Replace("#2F", "/").Replace("#2f", "/");
				byte[] data = file.Stream?.UnfilteredValue ?? new byte[0];
				result.Add(new PdfFileAttachment(fileName, mimeType, data));
			}
		}

		private static string BuildXmp(string fileName, string fxVersion, string level)
		{
			// PDF/A-3 identification and the Factur-X extension schema that names the attachment.
			return "<?xpacket begin=\"\uFEFF\" id=\"W5M0MpCehiHzreSzNTczkc9d\"?>\n" +
				"<x:xmpmeta xmlns:x=\"adobe:ns:meta/\">\n" +
				"<rdf:RDF xmlns:rdf=\"http://www.w3.org/1999/02/22-rdf-syntax-ns#\">\n" +
				"<rdf:Description rdf:about=\"\" xmlns:pdfaid=\"http://www.aiim.org/pdfa/ns/id/\">\n" +
				"<pdfaid:part>3</pdfaid:part>\n<pdfaid:conformance>B</pdfaid:conformance>\n</rdf:Description>\n" +
				"<rdf:Description rdf:about=\"\" xmlns:fx=\"urn:factur-x:pdfa:CrossIndustryDocument:invoice:1p0#\">\n" +
				"<fx:DocumentType>INVOICE</fx:DocumentType>\n" +
				"<fx:DocumentFileName>" + fileName + "</fx:DocumentFileName>\n" +
				"<fx:Version>" + fxVersion + "</fx:Version>\n" +
				"<fx:ConformanceLevel>" + level + "</fx:ConformanceLevel>\n</rdf:Description>\n" +
				"</rdf:RDF>\n</x:xmpmeta>\n<?xpacket end=\"w\"?>";
		}
	}
}
