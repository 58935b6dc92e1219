/*
 * Lets the user name a new anchor through a business item dialog. The item's anchor list is filled
 * with the document's bookmarks, leaving out names ending in "_begin" or "_end". On OK the entered
 * name goes to the owner's AddAnchor. Any exception is only traced as a warning, and the item is
 * closed in every case.
 */
using DevExpress.Utils;
using DevExpress.XtraRichEdit;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System.Diagnostics;
using System.Globalization;
using System;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>Represents a TextEditor add anchor command control.</summary>
    internal class TextEditorAddAnchorCommand : TextEditorCommandBase
    {
        /// <summary>Initializes a new instance of the TextEditorAddAnchorCommand class.</summary>
        /// <param name="control">Indicates the control.</param>
        /// <param name="owner">Indicates the owner.</param>
        public TextEditorAddAnchorCommand(RichEditControl control, TextEditorControl owner)
            : base(control, owner)
        {
        }

        /// <summary>Executes command.</summary>
        public override void Execute()
        {
            BusinessItem item = null;

            try
            {
                item = m_Owner.Container.BusinessItem.CreateItem("614711dc-4e6a-4879-8953-7d35e527dcac", false);
                ListItems listItems = new ListItems(true);
                foreach (var anchor in base.Control.Document.Bookmarks)
                {
                    if (!anchor.Name.EndsWithInvariantCultureIgnoreCase("_begin") && !anchor.Name.EndsWithInvariantCultureIgnoreCase("_end"))
                    {
                        // Each entry is keyed by the invariant lower-cased name and shows the name
                        // as written.
                        listItems.Add(new ListItem(anchor.Name.ToLower(CultureInfo.InvariantCulture), anchor.Name, listItems));
                    }
                }

                item.Properties["Runtime_Anchors"].ListItems = listItems;
                // Nothing is added unless the dialog returns OK; Convert.ToString turns a null
                // value into an empty string.
                if (item.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                {
                    string anchorName = Convert.ToString(item.Properties["Runtime_AnchorName"].Value);
                    m_Owner.AddAnchor(anchorName);
                }
            }
            catch (Exception ex)
            {
                // Failures are only traced, so the command still returns normally.
                tsControls.TraceEvent(TraceEventType.Warning, 1, "Failed to add anchor", new object[1] { ex });
            }
            finally
            {
                // The item stays null if CreateItem threw; otherwise it is closed after OK, cancel
                // or failure.
                if (item != null)
                {
                    item.AutoDispose = true;
                    item.Close();
                }
            }
        }
    }
}
