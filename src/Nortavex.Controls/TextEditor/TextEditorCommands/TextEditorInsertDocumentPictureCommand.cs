/*
 * Inserts a picture chosen through the resource manager at the caret. Execute runs the whole
 * selection and insertion inside the interactive context's ExecuteAsInteractive and hands the
 * callback's argument on to SelectDocumentPicture. The picture is then inserted in a single
 * document update and scaled to the control's DPI.
 */
using System.Drawing;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using OblaTec.BW2Browser;

    /// <summary>
    /// Inserts a picture from the document manager.
    /// </summary>
    internal class TextEditorInsertDocumentPictureCommand : InsertPictureCommand
    {
        private readonly IInteractiveContext interactiveContext;
        private readonly IResourceManager resourceManager;

        public TextEditorInsertDocumentPictureCommand(IRichEditControl control, IInteractiveContext interactiveContext, IResourceManager resourceManager) : base(control)
        {
            this.interactiveContext = interactiveContext;
            this.resourceManager = resourceManager;
        }

        public override void Execute()
        {
            interactiveContext.ExecuteAsInteractive(i =>
            {
                Image image = resourceManager.SelectDocumentPicture(i);
                // A null image ends the command without touching the document.
                if (image == null)
                {
                    return;
                }

                // EndUpdate sits in finally so an exception during insertion still closes the
                // update.
                Control.Document.BeginUpdate();
                try
                {
                    DocumentImage documentImage = Control.Document.Images.Insert(Control.Document.CaretPosition, image);
                    // Scaling needs the DPI of a concrete RichEditControl; other controls keep the
                    // default scale. Example: a 192 dpi image on a 96 dpi control gets ScaleX =
                    // 192 / 96 = 2.
                    if (Control is RichEditControl richEditControl)
                    {
                        documentImage.ScaleX = documentImage.Image.HorizontalResolution / richEditControl.DpiX;
                        documentImage.ScaleY = documentImage.Image.VerticalResolution / richEditControl.DpiY;
                    }
                }
                finally
                {
                    Control.Document.EndUpdate();
                }
            });
        }
    }
}
