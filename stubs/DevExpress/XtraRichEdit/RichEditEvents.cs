// Stand-in for DevExpress (no registry serves it): the events of the rich edit control.
using System;
using DevExpress.Utils.Menu;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Export;

namespace DevExpress.XtraRichEdit
{
	public class BeforeExportEventArgs : EventArgs
	{
		public BeforeExportEventArgs(DocumentFormat format, DocumentExporterOptions options)
		{
			Format = format;
			Options = options;
		}

		public DocumentFormat Format { get; }
		public DocumentExporterOptions Options { get; }
	}

	public delegate void BeforeExportEventHandler(object sender, BeforeExportEventArgs e);

	public class BeforeImportEventArgs : EventArgs
	{
		public BeforeImportEventArgs(DocumentFormat format, DocumentImporterOptions options)
		{
			Format = format;
			Options = options;
		}

		public DocumentFormat Format { get; }
		public DocumentImporterOptions Options { get; }
	}

	public delegate void BeforeImportEventHandler(object sender, BeforeImportEventArgs e);

	public class HyperlinkClickEventArgs : EventArgs
	{
		public HyperlinkClickEventArgs(Hyperlink hyperlink, bool control)
		{
			Hyperlink = hyperlink;
			Control = control;
		}

		public Hyperlink Hyperlink { get; }
		/// <summary>Whether the Ctrl key was down.</summary>
		public bool Control { get; }
		public bool Handled { get; set; }
	}

	public delegate void HyperlinkClickEventHandler(object sender, HyperlinkClickEventArgs e);

	/// <summary>The context menu of the rich edit control.</summary>
	public class RichEditPopupMenu : DXPopupMenu
	{
	}

	public class PopupMenuShowingEventArgs : EventArgs
	{
		public PopupMenuShowingEventArgs(RichEditPopupMenu menu)
		{
			Menu = menu;
		}

		public RichEditPopupMenu Menu { get; set; }
	}

	public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);
}
