// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemRichTextEdit (no registry serves
// DevExpress): a cell whose value is a formatted text (HTML, RTF or plain, as DocumentFormat
// says); the cell shows the text without its formatting, read by the rich edit document server.
using System;
using DevExpress.Utils;
using DevExpress.XtraRichEdit;
using RichDocumentFormat = DevExpress.XtraRichEdit.DocumentFormat;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemRichTextEdit : RepositoryItem
    {
        public RichDocumentFormat DocumentFormat { get; set; } = RichDocumentFormat.Rtf;

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            var text = editValue as string;
            if (string.IsNullOrEmpty(text) || (DocumentFormat != RichDocumentFormat.Html && DocumentFormat != RichDocumentFormat.Rtf))
            {
                return base.GetDisplayText(format, editValue);
            }

            using (var server = new RichEditDocumentServer())
            {
                if (DocumentFormat == RichDocumentFormat.Html)
                {
                    server.HtmlText = text;
                }
                else
                {
                    server.RtfText = text;
                }

                return server.Text.TrimEnd('\r', '\n');
            }
        }
    }
}
