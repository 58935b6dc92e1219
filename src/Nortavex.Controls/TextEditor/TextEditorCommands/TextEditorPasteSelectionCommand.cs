/*
 * Pastes clipboard content, inserting an image directly when the clipboard holds one. Execute
 * replaces the current selection with the clipboard image at the caret and scales it to the
 * control's DPI. In every other case it falls back to the base paste command. CanExecute always
 * returns true, and exceptions are traced as warnings instead of being rethrown.
 */
using System.Diagnostics;
using System.Windows.Forms;
using Nortavex.Controls.TextEditor;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Pastes the clipboard content; images are inserted directly.
    /// </summary>
    public class TextEditorPasteSelectionCommand : PasteSelectionCommand
    {
        private DevExpress.XtraRichEdit.RichEditControl m_Control;

        private static TraceSource tsControls = new TraceSource("Client.Controls");
        
        public TextEditorPasteSelectionCommand(RichEditControl control) : base(control)
        {
            m_Control = control;
        }

        public override bool CanExecute()
        {
            // Always true, so the command stays available even with an empty clipboard.
            return true;
        }

        public override void Execute()
        {
            try
            {
                if (Clipboard.ContainsImage())
                {
                    System.Drawing.Image image = Clipboard.GetImage();
                    if (image != null)
                    {
                        Control.Document.BeginUpdate();
                        try
                        {
                            // The selection is deleted first, so the image takes the place of the
                            // selected content.
                            Control.Document.Replace(Control.Document.Selection, "");
                            DocumentImage img = Control.Document.Images.Insert(Control.Document.CaretPosition, image);
                            // Example: a 144 dpi clipboard image on a 96 dpi control gets ScaleX =
                            // 144 / 96 = 1.5.
                            img.ScaleX = img.Image.HorizontalResolution / m_Control.DpiX;
                            img.ScaleY = img.Image.VerticalResolution / m_Control.DpiY;
                        }
                        finally
                        {
                            Control.Document.EndUpdate();
                        }
                    }
                    else
                    {
                        // The base paste handles the rare case where an image format is reported
                        // but no image can be read.
                        base.Execute();
                    }
                }
                else
                {
                    base.Execute();
                }
            }
            catch (System.Exception x)
            {
                tsControls.TraceEvent(TraceEventType.Warning, 1, "Failed to insert from clipboard: {0}", x);
            }
        }
    }
}
