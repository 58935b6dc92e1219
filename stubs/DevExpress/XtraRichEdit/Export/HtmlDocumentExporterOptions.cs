// Stand-in for DevExpress (no registry serves it): how a document is written as HTML.
using System.Text;
using DevExpress.XtraRichEdit.Export.Html;

namespace DevExpress.XtraRichEdit.Export
{
	/// <summary>The options of an export, handed to BeforeExport.</summary>
	public abstract class DocumentExporterOptions
	{
	}

	public class HtmlDocumentExporterOptions : DocumentExporterOptions
	{
		/// <summary>Inline: every run carries its CSS; otherwise the defaults go into a style sheet.</summary>
		public CssPropertiesExportType CssPropertiesExportType { get; set; } = CssPropertiesExportType.Style;
		public bool DefaultCharacterPropertiesExportToCss { get; set; } = true;
		public ExportRootTag ExportRootTag { get; set; } = ExportRootTag.Html;
		/// <summary>Pictures go into the HTML as data URIs (when no URI provider is given).</summary>
		public bool EmbedImages { get; set; }
		public Encoding Encoding { get; set; } = Encoding.UTF8;
		public HtmlNumberingListExportFormat HtmlNumberingListExportFormat { get; set; } = HtmlNumberingListExportFormat.HtmlFormat;
	}

	public class RtfCompatibilityOptions
	{
		/// <summary>This stand-in writes each picture once (as PNG) either way.</summary>
		public bool DuplicateObjectAsMetafile { get; set; }
	}

	/// <summary>How a document is written as RTF.</summary>
	public class RtfDocumentExporterOptions : DocumentExporterOptions
	{
		public RtfCompatibilityOptions Compatibility { get; } = new RtfCompatibilityOptions();
	}
}
