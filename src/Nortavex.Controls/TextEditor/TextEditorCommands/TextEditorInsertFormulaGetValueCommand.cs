/*
 * Defines a toolbar or menu entry that inserts a GetValue formula call for an item the user picks.
 * The outer command only stores key, caption, tooltip, picture and an optional shortcut, and wraps
 * a private InternalCommand that GetCommand hands out. When run, InternalCommand opens a browse
 * dialog through the owner's business item and resolves a caption for the chosen item through the
 * portal. It then inserts "GetValue(id) //caption" plus a line break into the editor.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using OblaTec.BW2Browser.Forms;
using Control = OblaTec.BW2Browser.Forms.Control;
using DevExpress.Utils.Commands;
using DevExpress.XtraRichEdit.Commands;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Fügt einen Formel-Aufruf für das Ausspielen den gewählten/relevanten Wert ein.
    /// </summary>
    public class TextEditorInsertFormulaGetValueCommand : TextEditorCommand
    {
        public TextEditorInsertFormulaGetValueCommand(TextEditorControl owner, string commandKey, string caption, string tooltip, string pictureID, Keys shortcutKey, Keys shortcutModifier, string BrowseGuid, string BrowseCondition, Dictionary<long, string> CaptionColumns, int lngNumber = -1)
        {
            Command = new InternalCommand(owner, lngNumber, BrowseGuid, BrowseCondition, CaptionColumns);
            Key = commandKey;
            Caption = caption;
            Tooltip = tooltip;
            PictureID = pictureID;
            // A shortcut is created when either the key or the modifier is set, so a modifier-only
            // shortcut is kept as well.
            if (shortcutKey != Keys.None || shortcutModifier != Keys.None)
            {
                this.Shortcut = new Shortcut();
                this.Shortcut.Key = shortcutKey;
                this.Shortcut.Modifier = shortcutModifier;
            }
        }

        public RichEditCommand GetCommand()
        {
            return Command;
        }

        private class InternalCommand : RichEditCommand
        {
            /// <summary>
            /// Holds the owning editor control; its Container supplies the business item used for
            /// browsing.
            /// </summary>
            private TextEditorControl m_Owner;
            /// <summary>
            /// Passed unchanged as the first argument of every GetItemText call; the default is -1.
            /// </summary>
            private int m_LngNumber;
            private OblaTec.BW2Browser.Portal m_Portal;
            private string m_BrowseCondition;
            private string m_BrowseGuid;
            private string m_BoidColumn;
            /// <summary>
            /// Maps a BOID to the name of the property whose value is used as the caption item id
            /// for items of that BOID.
            /// </summary>
            private Dictionary<long, string> m_CaptionColumns;

            public InternalCommand(TextEditorControl owner, int lngNumber, string BrowseGuid, string BrowseCondition, Dictionary<long, string> CaptionColumns) : base(owner.TextEditor)
            {
                m_Owner = owner;
                m_LngNumber = lngNumber;
                // The portal is read once here, so the owner's container and data provider must
                // already exist when the command is built.
                m_Portal = m_Owner.Container.ControlDataProvider.Portal;
                m_BrowseCondition = BrowseCondition;
                m_BrowseGuid = BrowseGuid;
                m_CaptionColumns = CaptionColumns;
            }

            public override void Execute()
            {
                long lngSelectedItem = 0;
                MessageBoxButton eBrowseResult = MessageBoxButton.OK;
                // The browse result passed by reference is not inspected; only a non-zero returned
                // id leads to an insertion.
                lngSelectedItem = m_Owner.Container.BusinessItem.Browse(m_BrowseGuid, 0, m_BrowseCondition, "", ref eBrowseResult);

                if (lngSelectedItem != 0)
                {
                    string strFormulaText = "GetValue(" + lngSelectedItem + ")";

                    string strCaption = "";

                    OblaTec.BW2Browser.BusinessObjects.BusinessItem item = null;
                    try
                    {
                        item = m_Portal.OpenItem(lngSelectedItem, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly);
                        long lngBOID = m_Portal.GetItemBOID(lngSelectedItem);
                        // When the item's BOID has an entry, the caption comes from the item id
                        // stored in the mapped property, cast to long. Otherwise the caption comes
                        // from the selected id itself.
                        if (m_CaptionColumns.ContainsKey(lngBOID))
                        {
                            strCaption = m_Portal.Cache.GetItemText(m_LngNumber, (long)item.Properties[m_CaptionColumns[lngBOID]].Value, "long");
                        }
                        else
                        {
                            strCaption = m_Portal.Cache.GetItemText(m_LngNumber, lngSelectedItem, "long");
                        }
                    }
                    finally
                    {
                        // The item is closed in finally even when a caption lookup throws. That
                        // exception is not caught here and still leaves Execute.
                        if (item != null && !item.IsClosed)
                            item.Close();
                    }
                    // Example: id 4711 with caption "Widget" gives "GetValue(4711) //Widget"
                    // followed by CRLF. An empty caption leaves "GetValue(4711) //" followed by
                    // CRLF.
                    strFormulaText = strFormulaText + " //" + strCaption + "\r\n";

                    if (!string.IsNullOrEmpty(strFormulaText))
                    {
                        m_Owner.InsertText(strFormulaText);
                        // Focus goes back to the editor after insertion.
                        m_Owner.SetFocus();
                    }
                }
            }

            public override void ForceExecute(ICommandUIState state)
            {
                // The UI state is ignored, so the formula command runs unconditionally.
                Execute();
            }

            protected override void UpdateUIStateCore(ICommandUIState state)
            {
            }

            public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId DescriptionStringId
            {
                get { return 0; }
            }

            public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId MenuCaptionStringId
            {
                get { return 0; }
            }
        }
    }
}
