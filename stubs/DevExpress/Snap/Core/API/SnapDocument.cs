// Stand-in for DevExpress (no registry serves it): the document of a SnapDocumentServer: its
// content, fields and data sources. Only its fields and text are read.
using System;
using System.Linq;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.Snap.Core.API
{
	public class SnapDocument : NativeDocument
	{
		private WordContent content;

		internal SnapDocument()
		{
		}

		public DataSourceInfoCollection DataSources { get; } = new DataSourceInfoCollection();

		public override FieldCollection Fields =>
			new FieldCollection((content?.Fields ?? Enumerable.Empty<FieldSpan>()).Select(f => new Field(new DocumentRange(f.CodeStart, f.CodeLength))).ToList());

		public override string GetText(DocumentRange range)
		{
			string text = content?.Text ?? string.Empty;
			int start = range.Start.ToInt();
			if (start < 0 || start + range.Length > text.Length)
				throw new ArgumentOutOfRangeException(nameof(range));
			return text.Substring(start, range.Length);
		}

		/// <summary>The mail-merge document is kept in its file format; it is not edited.</summary>
		internal override DocModel Model => throw new NotSupportedException("A mail-merge document of this stand-in can't be edited.");

		internal WordContent Content
		{
			get => content;
			set => content = value;
		}
	}
}
