/*
 * Copies the editor's selection to the Windows clipboard as RTF, plain Unicode text and HTML at
 * once. ExecuteCore exports the selection as HTML while OnBeforeExport is attached to the
 * control's BeforeExport event, wraps that HTML for the clipboard, then adds the RTF and text
 * exports to the same DataObject. CustomUriProvider decides which stylesheet and image URIs the
 * HTML export writes.
 */
using System.Diagnostics;
using System.Windows.Forms;
using DevExpress.Office.Services;
using DevExpress.Office.Services.Implementation;
using DevExpress.Office.Utils;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public class TextEditorCopySelectionCommand : CopySelectionCommand
    {
        private DevExpress.XtraRichEdit.RichEditControl m_Control;

        private static TraceSource tsControls = new TraceSource("Client.Controls");

        public TextEditorCopySelectionCommand(DevExpress.XtraRichEdit.RichEditControl control) : base(control)
        {
            m_Control = control;
        }

        protected override void ExecuteCore()
        {
            RichEditControl control = (RichEditControl) Control;
            // Attached only around the HTML export and detached in the finally block, so an
            // exception during export cannot leave the handler subscribed for later exports.
            control.BeforeExport += OnBeforeExport;
            string html = string.Empty;
            control.Options.Export.Html.ExportRootTag = ExportRootTag.Html;
            try
            {
                // GetHtmlClipboardFormat wraps the exported fragment in the header that the
                // clipboard HTML format requires.
                html = ClipboardFormatHtmlHelper.GetHtmlClipboardFormat(
                    Control.Document.GetHtmlText(Control.Document.Selection, new CustomUriProvider(), control.Options.Export.Html));
            }
            finally
            {
                control.BeforeExport -= OnBeforeExport;
            }

            DataObject obj = new DataObject();
            obj.SetData(OfficeDataFormats.Rtf, control.Document.GetRtfText(control.Document.Selection));
            obj.SetData(OfficeDataFormats.UnicodeText, control.Document.GetText(control.Document.Selection));
            obj.SetData(OfficeDataFormats.Html, html);

            Clipboard.Clear();
            // Clearing first drops formats left by earlier copies; passing false means the data is
            // not kept on the clipboard once the application exits.
            Clipboard.SetDataObject(obj, false);
        }

        private void OnBeforeExport(object sender, BeforeExportEventArgs e)
        {
            // Only HTML exporter options are changed: inline CSS and embedded images keep the
            // pasted fragment from depending on outside files.
            if (e.Options is HtmlDocumentExporterOptions htmlDocumentExporterOptions)
            {
                htmlDocumentExporterOptions.CssPropertiesExportType = CssPropertiesExportType.Inline;
                htmlDocumentExporterOptions.ExportRootTag = ExportRootTag.Body;
                htmlDocumentExporterOptions.EmbedImages = true;
            }
        }
    }

    public class CustomUriProvider : IUriProvider
    {
        /// <summary>
        /// Returns an empty string for every stylesheet, so no external stylesheet link is written.
        /// </summary>
        public string CreateCssUri(string rootUri, string styleText, string relativeUri)
        {
            return string.Empty;
        }

        public string CreateImageUri(string rootUri, OfficeImage image, string relativeUri)
        {
            // An image that already has a URI keeps it; otherwise DataStringUriProvider builds a
            // data URI that carries the image bytes.
            if (string.IsNullOrEmpty(image.Uri))
            {
                return new DataStringUriProvider().CreateImageUri(rootUri, image, relativeUri);
            }
            return image.Uri;
        }
    }
}
