// Stand-in for DevExpress (no registry serves it): the options of the document server and the rich
// edit control. The ones this stand-in acts on: inline pictures, hyperlinks (clicks), the drop of
// files, the HTML export settings and the default save format; the others are kept as set.
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

namespace DevExpress.XtraRichEdit
{
	public enum DocumentCapability { Default, Disabled, Enabled, Hidden }

	public enum RichEditViewType { PrintLayout, Draft, Simple }

	public enum RichEditRulerVisibility { Auto, Visible, Hidden }

	public enum RichEditScrollbarVisibility { Auto, Visible, Hidden }

	public enum DocumentLayoutUnit { Document, Twip, Pixel, Point }

	public class DocumentCapabilitiesOptions
	{
		public DocumentCapability Bookmarks { get; set; }
		public DocumentCapability HeadersFooters { get; set; }
		public DocumentCapability Hyperlinks { get; set; }
		public DocumentCapability InlinePictures { get; set; }
		public DocumentCapability Sections { get; set; }
	}

	public class DocumentSaveOptions
	{
		public DocumentFormat DefaultFormat { get; set; } = DocumentFormat.Rtf;
	}

	public class MhtDocumentExporterOptions
	{
		public HtmlNumberingListExportFormat HtmlNumberingListExportFormat { get; set; }
	}

	public class RichEditExportOptions
	{
		public HtmlDocumentExporterOptions Html { get; } = new HtmlDocumentExporterOptions();
		public MhtDocumentExporterOptions Mht { get; } = new MhtDocumentExporterOptions();
	}

	/// <summary>The options of an import, handed to BeforeImport.</summary>
	public abstract class DocumentImporterOptions
	{
		/// <summary>The address relative picture sources are read against.</summary>
		public string SourceUri { get; set; }
	}

	public class HtmlDocumentImporterOptions : DocumentImporterOptions
	{
		/// <summary>This stand-in always reads pictures while the HTML is read.</summary>
		public bool AsyncImageLoading { get; set; } = true;
	}

	public class RichEditImportOptions
	{
		public HtmlDocumentImporterOptions Html { get; } = new HtmlDocumentImporterOptions();
	}

	public class RulerOptions
	{
		public RichEditRulerVisibility Visibility { get; set; }
	}

	public class ScrollbarOptions
	{
		public RichEditScrollbarVisibility Visibility { get; set; }
	}

	public class MailMergeOptions
	{
		public bool KeepLastParagraph { get; set; } = true;
	}

	public class HyperlinkOptions
	{
		public bool ShowToolTip { get; set; } = true;
	}

	public class BehaviorOptions
	{
		public DocumentCapability ShowPopupMenu { get; set; }
		public DocumentCapability Drop { get; set; }
	}

	public class SpellCheckerOptions
	{
		public bool AutoDetectDocumentCulture { get; set; } = true;
	}

	public class RichEditControlOptions
	{
		public DocumentCapabilitiesOptions DocumentCapabilities { get; } = new DocumentCapabilitiesOptions();
		public DocumentSaveOptions DocumentSaveOptions { get; } = new DocumentSaveOptions();
		public RichEditExportOptions Export { get; } = new RichEditExportOptions();
		public RichEditImportOptions Import { get; } = new RichEditImportOptions();
		public RulerOptions HorizontalRuler { get; } = new RulerOptions();
		public RulerOptions VerticalRuler { get; } = new RulerOptions();
		public ScrollbarOptions HorizontalScrollbar { get; } = new ScrollbarOptions();
		public ScrollbarOptions VerticalScrollbar { get; } = new ScrollbarOptions();
		public MailMergeOptions MailMerge { get; } = new MailMergeOptions();
		public HyperlinkOptions Hyperlinks { get; } = new HyperlinkOptions();
		public BehaviorOptions Behavior { get; } = new BehaviorOptions();
		public SpellCheckerOptions SpellChecker { get; } = new SpellCheckerOptions();
	}
}
