/*
 * Inserts an image stored in the document manager. Execute opens a browse dialog limited to image
 * file types and resolves the chosen id to a GUID. It opens that item read-only as an
 * AttachmentItem, decodes its bytes into an Image and hands it to the owner's InsertPicture.
 * Errors are logged through the portal's trace.
 */
using System;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Commands;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using Sys = System;

    /// <summary>
    /// Fügt ein Bild aus dem Dokumentenmanager ein
    /// </summary>
    public class TextEditorInsertImageFromDocMngCommand : InsertPictureCommand
    {
        private TextEditorControl m_Owner;

        public TextEditorInsertImageFromDocMngCommand(IRichEditControl control, TextEditorControl owner) : base(control)
        {
            m_Owner = owner;
        }

        public override void Execute()
        {
            try
            {
                // Starts as Cancel, so only a browse that explicitly reports OK and returns a
                // non-zero id continues.
                OblaTec.BW2Browser.Forms.MessageBoxButton eReturn = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel;
                // The condition limits the browse to documents whose type is .jpg, .jpeg, .gif,
                // .png, .tif or .bmp.
                long documentId = m_Owner.Container.BusinessItem.Browse("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", 0, "Document_Type IN ('.jpg', '.jpeg', '.gif', '.png', '.tif', '.bmp')", "", ref eReturn);
                if (eReturn == OblaTec.BW2Browser.Forms.MessageBoxButton.OK && documentId != 0)
                {
                    string strGuid = m_Owner.Container.ControlDataProvider.Portal.GetItemGUIDbyID(documentId);

                    try
                    {
                        // A document that is not an AttachmentItem fails this cast, and the inner
                        // catch logs it.
                        OblaTec.BW2Browser.BusinessObjects.AttachmentItem Item = (OblaTec.BW2Browser.BusinessObjects.AttachmentItem)m_Owner.Container.ControlDataProvider.Portal.OpenItem(strGuid, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly);
                        byte[] imageBytes = Item.GetBytes();
                        Sys.IO.MemoryStream stream = new Sys.IO.MemoryStream();
                        stream.Write(imageBytes, 0, imageBytes.Length);
                        // The second argument turns on the image's embedded color management.
                        System.Drawing.Image img = System.Drawing.Image.FromStream(stream, true);
                        m_Owner.InsertPicture(img);
                        ((OblaTec.BW2Browser.BusinessObjects.BusinessItem)Item).Close();
                    }
                    catch (Sys.Exception x2)
                    {
                        // Errors from opening, decoding or inserting the document are logged here
                        // and do not reach the outer catch.
                        m_Owner.Container.ControlDataProvider.Portal.Trace.Log(x2, this);
                    }
                }
            }
            catch (Sys.Exception x)
            {
                // Catches failures of the browse step and the GUID lookup, and logs them with a
                // message prefix.
                m_Owner.Container.ControlDataProvider.Portal.Trace.Log("Failed to insert image from document manager: " + x, this);
            }
        }
    }
}
