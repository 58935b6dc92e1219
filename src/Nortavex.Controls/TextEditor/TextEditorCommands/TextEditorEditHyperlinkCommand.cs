/*
 * Opens a dialog item filled from the hyperlink under the caret or in the selection, then writes
 * the user's changes back into that same hyperlink. Execute copies the link's text, tooltip and
 * the document's plain anchors into the item. It then sorts the link into a type number (0 web, 1
 * mail, 2 anchor, 3 file) with matching link, subject and new-window values. After OK, it reads
 * those values back, replaces the range text unless the link holds an image, and hands the rest to
 * Utils.FillHyperlink. CanExecute uses the same lookup.
 */
using System;
using System.Collections.Generic;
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
using Nortavex.Controls.TextEditor.Dialogs;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public class TextEditorEditHyperlinkCommand : TextEditorHyperlinkCommandBase
    {
        /// <summary>
        /// Execute reaches the dialog container by casting m_Owner to TextEditorControl, so this
        /// command depends on the owner being that control type.
        /// </summary>
        public TextEditorEditHyperlinkCommand(RichEditControl control, TextEditorControl owner) : base(control, owner)
        {
        }

        public override void Execute()
        {
            // The hyperlink is looked up once. When none is found, Execute shows no dialog and
            // changes nothing.
            Hyperlink link = GetHyperlinkUnderCaretOrInSelection();

            if (link != null)
            {
                try
                {
                    BusinessItem item = (this.m_Owner as TextEditorControl).Container.BusinessItem.CreateItem(
                        "84babef4-8085-46a1-b434-f97e3464aa96", false);

                    // The dialog starts with the current visible text of the link's range.
                    item.Properties["Runtime_Text"].Value = Control.Document.GetText(link.Range);

                    // Text of a link that contains an image cannot be edited, since replacing it
                    // would remove the image.
                    if (Control.Document.Images.Get(link.Range).Count > 0)
                    {
                        item.Properties["Runtime_Text"].ReadOnly = true;
                    }
                    item.Properties["Runtime_Tooltip"].Value = link.ToolTip;

                    // Add anchors to cbo list.
                    ListItems anchorList = new ListItems(true);

                    // Uses the same filter as the delete-anchor dialog: "Intro_Begin" and
                    // "intro_end" are skipped, while "Chapter1" is added with key "chapter1" and
                    // display text "Chapter1".
                    foreach (Bookmark bookmark in Control.Document.Bookmarks)
                    {
                        if (!bookmark.Name.EndsWith("_begin", StringComparison.InvariantCultureIgnoreCase) &&
                            !bookmark.Name.EndsWith("_end", StringComparison.InvariantCultureIgnoreCase))
                        {
                            anchorList.Add(new ListItem(bookmark.Name.ToLower(CultureInfo.InvariantCulture),
                                bookmark.Name, anchorList));
                        }
                    }

                    item.Properties["Runtime_ExistingAnchors"].ListItems = anchorList;

                    // A link with only an anchor is an in-document link (type 2) and selects that
                    // anchor in the dialog.
                    if (!string.IsNullOrEmpty(link.Anchor) && string.IsNullOrEmpty(link.NavigateUri))
                    {
                        item.Properties["Runtime_HyperlinkType"].Value = 2;
                        // The preselected value is the anchor name exactly as stored on the link,
                        // not its lower-cased list key.
                        item.Properties["Runtime_ExistingAnchors"].Value = link.Anchor;
                    }
                    else
                    {
                        Uri navUri = null;

                        // A NavigateUri that is not a valid absolute URI leaves navUri null, and
                        // the link is then treated as a web link (type 0).
                        try
                        {
                            if (!string.IsNullOrEmpty(link.Anchor))
                            {
                                // The anchor is appended after "#" so that Uri parses the full
                                // address; its scheme then decides between the mail, file and web
                                // branches.
                                navUri = new Uri(link.NavigateUri + "#" + link.Anchor);
                            }
                            else
                            {
                                navUri = new Uri(link.NavigateUri);
                            }
                        }
                        catch (Exception)
                        {
                            navUri = null;
                        }

                        if (navUri != null && !string.IsNullOrEmpty(navUri.Scheme) && 
                            navUri.Scheme.StartsWith("mailto", StringComparison.InvariantCultureIgnoreCase))
                        {
                            item.Properties["Runtime_HyperlinkType"].Value = 1;
                            // The prefix is cut from the raw NavigateUri, not from navUri. For
                            // example, "mailto:x?subject=Hi" gives strMailLink "x?subject=Hi",
                            // which is split into link "x" and subject "Hi".
                            string strMailLink = link.NavigateUri.Substring("mailto:".Length);

                            // The test is "> 0", not ">= 0". A "?subject=" at position 0, meaning
                            // an empty address, is not split, and the whole string goes into
                            // Runtime_Link.
                            if (strMailLink.IndexOf("?subject=") > 0)
                            {
                                item.Properties["Runtime_Link"].Value = 
                                    strMailLink.Remove(strMailLink.IndexOf("?subject="));
                                item.Properties["Runtime_Subject"].Value =
                                    strMailLink.Substring(strMailLink.IndexOf("?subject=") + "?subject=".Length);
                            }
                            else
                            {
                                item.Properties["Runtime_Link"].Value = strMailLink;
                            }
                        }
                        else if (navUri != null && !string.IsNullOrEmpty(navUri.Scheme) &&
                            navUri.Scheme.StartsWith("file", StringComparison.InvariantCultureIgnoreCase))
                        {
                            // File links keep the raw NavigateUri as the link, and the new-window
                            // option is always set to false for them.
                            item.Properties["Runtime_HyperlinkType"].Value = 3;
                            item.Properties["Runtime_Link"].Value = link.NavigateUri;
                            item.Properties["Runtime_OpenInNewWindow"].Value = false;
                        }
                        else
                        {
                            item.Properties["Runtime_HyperlinkType"].Value = 0;

                            // The web link shown in the dialog has the anchor joined back on, so
                            // "page" with anchor "top" is shown as "page#top".
                            if (!string.IsNullOrEmpty(link.Anchor))
                            {
                                item.Properties["Runtime_Link"].Value = link.NavigateUri + "#" + link.Anchor;
                            }
                            else
                            {
                                item.Properties["Runtime_Link"].Value = link.NavigateUri;
                            }
                            // A null Target gives false; only "_blank", in any case, gives true.
                            item.Properties["Runtime_OpenInNewWindow"].Value =
                                (link.Target != null && link.Target.Equals("_blank", StringComparison.InvariantCultureIgnoreCase));
                        }
                    }

                    // The dialog values are read back only on OK. On any other result, the item is
                    // just closed and the link stays untouched.
                    if (item.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                    {
                        string userLink = Convert.ToString(item.Properties["Runtime_Link"].Value);
                        string userText = Convert.ToString(item.Properties["Runtime_Text"].Value);
                        string userTooltip = Convert.ToString(item.Properties["Runtime_Tooltip"].Value);
                        string userSubject = Convert.ToString(item.Properties["Runtime_Subject"].Value);
                        bool userOpenInNewWindow = Convert.ToBoolean(item.Properties["Runtime_OpenInNewWindow"].Value);
                        // The type number may be the one set above or one changed in the dialog.
                        // It is cast directly to the HyperlinkType enum.
                        HyperlinkType userHyperlinkType = (HyperlinkType)Convert.ToInt32(item.Properties["Runtime_HyperlinkType"].Value);

                        // An empty display text falls back to the link address so the hyperlink
                        // never ends up without visible text.
                        if (string.IsNullOrEmpty(userText))
                        {
                            userText = userLink;
                        }

                        // The text replacement is wrapped in BeginUpdate and EndUpdate, so the
                        // document handles it as one batched update.
                        Control.Document.BeginUpdate();
                        // Replacing the range text keeps the same hyperlink object, which
                        // FillHyperlink then updates with the new target.
                        if (Control.Document.Images.Get(link.Range).Count == 0)
                        {
                            Control.Document.Replace(link.Range, userText);
                        }
                        Control.Document.EndUpdate();
                        // The link's target settings are applied after the update batch is closed.
                        // The subject and new-window values are passed for every type, and
                        // FillHyperlink receives the chosen type along with them.
                        Utils.FillHyperlink(link, userHyperlinkType, userLink, userTooltip, userSubject, userOpenInNewWindow);
                    }

                    // close the item using the framework function.
                    item.AutoDispose = true;
                    item.Close();
                }
                catch (Exception ex)
                {
                    // Any failure is only traced as a warning; in that case the item is not closed
                    // here.
                    tsControls.TraceEvent(TraceEventType.Warning, 1,
                        "Failed to edit hyperlink", ex);
                }
            }
        }

        public override bool CanExecute()
        {
            // This returns true exactly when Execute would find a hyperlink to edit.
            return GetHyperlinkUnderCaretOrInSelection() != null;
        }
    }
}
