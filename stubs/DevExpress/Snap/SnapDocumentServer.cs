// Stand-in for DevExpress (no registry serves it): loads, mail-merges and saves rich text
// documents (OpenXml through DocumentFormat.OpenXml, RTF in its source) without a user interface.
using System;
using System.Data;
using System.IO;
using DevExpress.Snap.Core.API;
using DevExpress.Snap.Core.Options;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.Snap
{
	// Inside the namespace, so the name wins over the OpenXml package's root namespace.
	using DocumentFormat = DevExpress.XtraRichEdit.DocumentFormat;

	public class SnapDocumentServer : IDisposable
	{
		public SnapDocument Document { get; } = new SnapDocument();

		public void LoadDocument(Stream stream, DocumentFormat documentFormat)
		{
			Document.Content = WordContent.Load(stream, documentFormat);
		}

		public void SaveDocument(string fileName, DocumentFormat documentFormat)
		{
			var content = Document.Content ?? WordContent.CreateEmpty(documentFormat);
			if (content.Format != documentFormat)
				throw new NotSupportedException($"A document read as {content.Format} can't be written as {documentFormat}.");
			using (var file = new FileStream(fileName, FileMode.Create, FileAccess.Write))
				content.Save(file);
		}

		public SnapMailMergeExportOptions CreateSnapMailMergeExportOptions()
		{
			return new SnapMailMergeExportOptions();
		}

		/// <summary>
		/// Fills the target with one copy of this document per record of the data source that the
		/// options name.
		/// </summary>
		public void SnapMailMerge(SnapMailMergeExportOptions options, SnapDocument targetDocument)
		{
			if (Document.Content == null)
				throw new InvalidOperationException("No document is loaded.");
			var source = Document.DataSources.Find(options.DataSourceName)
				?? throw new InvalidOperationException($"The document has no data source named '{options.DataSourceName}'.");
			var table = source as DataTable ?? (source as DataView)?.ToTable()
				?? throw new NotSupportedException($"Data sources of type {source.GetType()} are not supported.");
			targetDocument.Content = Document.Content.MailMerge(table, options.CopyTemplateStyles);
		}

		public void Dispose()
		{
		}
	}
}
