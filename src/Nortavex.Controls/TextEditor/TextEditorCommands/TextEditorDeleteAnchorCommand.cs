/*
 * Lets the user pick anchors to delete from the document. Execute creates a dialog item through
 * the business framework, fills its Runtime_Anchors list with the document's bookmark names, and
 * shows it. On OK it passes each entry of Runtime_DeletedAnchors to the owner's DeleteAnchor.
 * Failures are traced as warnings instead of being thrown, and the dialog item is closed whenever
 * it was created.
 */
using System;
using System.Globalization;

using System.Diagnostics;

using DevExpress;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraBars;
using DevExpress.XtraLayout;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Utils.Commands;

using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;

using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.TextEditor;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    class TextEditorDeleteAnchorCommand : TextEditorCommandBase
    {
        public TextEditorDeleteAnchorCommand(RichEditControl control, TextEditorControl owner) : base(control, owner)
        {
        }

        public override void Execute()
        {
            // Declared outside the try so that the finally block can close it even when a later
            // step throws.
            BusinessItem item = null;

            try
            {
                item = m_Owner.Container.BusinessItem.CreateItem("6a7948d4-2cec-4616-93e5-6c2127cc2a82", false);

                // Add anchors to cbo list.
                ListItems anchorList = new ListItems(true);

                foreach (Bookmark bookmark in Control.Document.Bookmarks)
                {
                    // Bookmarks whose names end in _begin or _end, in any letter case, are left
                    // out of the choices.
                    if (!bookmark.Name.EndsWith("_begin", StringComparison.InvariantCultureIgnoreCase) &&
                        !bookmark.Name.EndsWith("_end", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The first argument is the name lower-cased with the invariant culture;
                        // the second keeps the original spelling.
                        anchorList.Add(new ListItem(bookmark.Name.ToLower(CultureInfo.InvariantCulture),
                            bookmark.Name, anchorList));
                    }
                }

                item.Properties["Runtime_Anchors"].ListItems = anchorList;

                if (item.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                {
                    if (item.Properties["Runtime_DeletedAnchors"].ListItems != null)
                    {
                        anchorList = item.Properties["Runtime_DeletedAnchors"].ListItems;

                        for(int i=0;i<anchorList.Count;i++)
                        {
                            // Each entry's Key is cast with as, so a key that is not a string
                            // reaches DeleteAnchor as null.
                            m_Owner.DeleteAnchor(anchorList[i].Key as string);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                tsControls.TraceEvent(TraceEventType.Warning, 1,
                    "Failed to delete anchor", ex);
            }
            finally
            {
                if (item != null)
                {
                    // close the item using the framework function.
                    item.AutoDispose = true;
                    item.Close();
                }
            }
        }

        /// <summary>
        /// Always enabled, even when the document has no bookmarks.
        /// </summary>
        public override bool CanExecute()
        {
            return true;
        }
    }
}
