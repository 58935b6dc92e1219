// Stand-in for DevExpress (no registry serves it): the document of a SnapDocumentServer: its
// content, fields and data sources.
using System;
using System.Linq;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.Snap.Core.API
{
	public class SnapDocument : Document
	{
		private WordContent content;

		internal SnapDocument()
		{
		}

		public DataSourceInfoCollection DataSources { get; } = new DataSourceInfoCollection();

		public FieldCollection Fields =>
			new FieldCollection((content?.Fields ?? Enumerable.Empty<FieldSpan>()).Select(f => new Field(new DocumentRange(f.CodeStart, f.CodeLength))).ToList());

		public string GetText(DocumentRange range)
		{
			string text = content?.Text ?? string.Empty;
			if (range.Start < 0 || range.Start + range.Length > text.Length)
				throw new ArgumentOutOfRangeException(nameof(range));
			return text.Substring(range.Start, range.Length);
		}

		internal WordContent Content
		{
			get => content;
			set => content = value;
		}
	}
}
