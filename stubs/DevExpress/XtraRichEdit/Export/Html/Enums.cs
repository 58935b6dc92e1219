// Stand-in for DevExpress (no registry serves it): choices of the HTML export.
namespace DevExpress.XtraRichEdit.Export.Html
{
	public enum CssPropertiesExportType { Style, Link, Inline }

	/// <summary>Html writes a whole page, Body only the body element.</summary>
	public enum ExportRootTag { Html, Body }

	/// <summary>HtmlFormat writes lists as ul/ol, PlainTextFormat as paragraphs that start with the bullet or number.</summary>
	public enum HtmlNumberingListExportFormat { HtmlFormat, PlainTextFormat }
}
