/*
 * Inserts a new hyperlink through a business-item dialog. Execute creates a dialog item from a
 * fixed GUID and prefills it with the selected text and the document's bookmark anchors. On OK it
 * reads the entered link settings back and passes them to the owner's InsertHyperlink. CanExecute
 * allows the command only where no existing hyperlink is under the caret or in the selection.
 */
using System;
using System.Diagnostics;
using Nortavex.Controls.TextEditor.Dialogs;
using DevExpress.Utils;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Inserts a new hyperlink.
    /// </summary>
    public class TextEditorInsertHyperlinkCommand : TextEditorHyperlinkCommandBase
    {
        public TextEditorInsertHyperlinkCommand(RichEditControl control, TextEditorControl owner) : base(control, owner)
        {
        }

        public override void Execute()
        {
            try
            {
                // If the owner is not a TextEditorControl, the cast yields null and the resulting
                // exception is handled by the catch below.
                OblaTec.BW2Browser.BusinessObjects.BusinessItem item = (m_Owner as TextEditorControl).Container.BusinessItem.CreateItem("84babef4-8085-46a1-b434-f97e3464aa96", false);
                item.Properties["Runtime_Text"].Value = Control.Document.GetText(Control.Document.Selection);
                if (Control.Document.Images.Get(Control.Document.Selection).Count > 0)
                {
                    // Text that contains images cannot be retyped in the dialog, so the text field
                    // is locked.
                    item.Properties["Runtime_Text"].ReadOnly = true;
                }
                var anchorList = new OblaTec.BW2Browser.Tools.ListItems(true);
                foreach (Bookmark bookmark in Control.Document.Bookmarks)
                {
                    // Bookmarks ending in "_begin" or "_end" are skipped, ignoring case, as in the
                    // base class's request builder.
                    if (bookmark.Name.EndsWithInvariantCultureIgnoreCase("_begin") || bookmark.Name.EndsWithInvariantCultureIgnoreCase("_end"))
                        continue;
                    // Each entry keeps the lower-case name as key and the original name as
                    // caption; unlike GetSelectHyperlinkRequest, names that differ only in case
                    // are not merged.
                    anchorList.Add(new OblaTec.BW2Browser.Tools.ListItem(bookmark.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture), bookmark.Name, anchorList));
                }
                item.Properties["Runtime_ExistingAnchors"].ListItems = anchorList;
                if (anchorList.Count > 0)
                {
                    // The first anchor is preselected so the field is not empty when anchors
                    // exist.
                    item.Properties["Runtime_ExistingAnchors"].Value = anchorList[0].CurrentCaption;
                }
                if (item.ShowDialog() == OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK)
                {
                    string strLink = Convert.ToString(item.Properties["Runtime_Link"].Value);
                    string strText = Convert.ToString(item.Properties["Runtime_Text"].Value);
                    string strTooltip = Convert.ToString(item.Properties["Runtime_Tooltip"].Value);
                    string strSubject = Convert.ToString(item.Properties["Runtime_Subject"].Value);
                    bool blnOpenInNewWindow = Convert.ToBoolean(item.Properties["Runtime_OpenInNewWindow"].Value);
                    HyperlinkType eHyperlinkType = (HyperlinkType) Convert.ToInt32(item.Properties["Runtime_HyperlinkType"].Value);

                    if (string.IsNullOrEmpty(strText))
                    {
                        // An empty display text falls back to the link, so the link itself becomes
                        // the visible text.
                        strText = strLink;
                    }
                    (m_Owner as TextEditorControl).InsertHyperlink(eHyperlinkType, strLink, strText, strTooltip, strSubject, blnOpenInNewWindow);
                }
                // Reached after both OK and cancel, so the dialog item is closed either way.
                item.AutoDispose = true;
                item.Close();
            }
            catch (Exception e)
            {
                // Failures are traced as warnings and not rethrown, so a failed insert leaves the
                // document unchanged.
                tsControls.TraceEvent(TraceEventType.Warning, 1, "Failed to insert hyperlink", e);
            }
        }

        public override bool CanExecute()
        {
            // Also true when the owner's hyperlinks are inactive, because the lookup then returns
            // null.
            return GetHyperlinkUnderCaretOrInSelection() == null;
        }
    }
}
