/*
 * Inserts one or more image files chosen in a file dialog at the caret. Each file is loaded with
 * Image.FromFile and inserted in its own document update. Each picture is scaled by its resolution
 * against the control's DPI, and any exception is traced as a warning.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Nortavex.Controls.TextEditor;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Commands;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Inserts an image from a file location.
    /// </summary>
    public class TextEditorInsertImageCommand : InsertPictureCommand
    {
        private DevExpress.XtraRichEdit.RichEditControl m_Control;

        private static TraceSource tsControls = new TraceSource("Client.Controls");
        
        public TextEditorInsertImageCommand(RichEditControl control) : base(control)
        {
            m_Control = control;
        }

        public override void Execute()
        {
            try
            {
                // The filter offers ICO, BMP, JPG, JPEG, GIF and PNG files, with "All files" as a
                // second choice.
                string[] strFiles = OblaTec.BW2Browser.Tools.FileDialog.OpenFiles("", "Image Files (*.ICO;*.BMP;*.JPG;*.JPEG;*.GIF;*.PNG)|*.ICO;*.BMP;*.JPG;*.JPEG;*.GIF;*.PNG|All files (*.*)|*.*");
                // A null or empty result, such as a cancelled dialog, inserts nothing.
                if (strFiles != null && strFiles.Length != 0)
                {
                    Image img = null;

                    foreach (var strFile in strFiles)
                    {
                        // An unreadable or non-image file throws here. This ends the loop, and
                        // images already inserted stay in the document.
                        img = System.Drawing.Image.FromFile(strFile);
                        if (img != null)
                        {
                            // Each image gets its own BeginUpdate/EndUpdate pair, with EndUpdate
                            // in finally so a failed insert still closes the update.
                            Control.Document.BeginUpdate();
                            try
                            {
                                DevExpress.XtraRichEdit.API.Native.DocumentImage image = Control.Document.Images.Insert(Control.Document.CaretPosition, img);
                                // Example: a 300 dpi scan on a 96 dpi control gets ScaleX = 300 /
                                // 96 = 3.125.
                                image.ScaleX = image.Image.HorizontalResolution / m_Control.DpiX;
                                image.ScaleY = image.Image.VerticalResolution / m_Control.DpiY;
                            }
                            finally
                            {
                                Control.Document.EndUpdate();
                            }
                        }
                    }
                }
            }
            catch (System.Exception x)
            {
                // Failures are logged as warnings and not rethrown.
                tsControls.TraceEvent(TraceEventType.Warning, 1, "Failed to insert image from disc: {0}", x);
            }
        }
    }
}
