/*
 * Defines a toolbar or menu entry that inserts a stored text fragment into the editor. The outer
 * command holds key, caption, tooltip, picture and an optional shortcut, and wraps a private
 * InternalCommand that GetCommand returns. Running that inner command forwards the fragment number
 * to the owner's InsertTextFragment.
 */
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.XtraRichEdit.Commands;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    /// <summary>
    /// Fügt einen Text-Block aus der Business-Object-Datenbank ein
    /// </summary>
    public class TextEditorInsertTextBlockCommand : TextEditorCommand
    {
        public TextEditorInsertTextBlockCommand(TextEditorControl owner, string commandKey, string caption, string tooltip, string pictureID, Keys shortcutKey, Keys shortcutModifier, int lngNumber = -1)
        {
            Command = new InternalCommand(owner, lngNumber);
            Key = commandKey;
            Caption = caption;
            Tooltip = tooltip;
            PictureID = pictureID;
            // A shortcut is created when either the key or the modifier is set.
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
            private TextEditorControl m_Owner;
            /// <summary>
            /// Fragment number passed to InsertTextFragment; it is -1 unless the caller supplies
            /// one.
            /// </summary>
            private int m_LngNumber;

            public InternalCommand(TextEditorControl owner, int lngNumber) : base(owner.TextEditor)
            {
                m_Owner = owner;
                m_LngNumber = lngNumber;
            }

            public override void Execute()
            {
                // All insertion logic is left to the owner; this command adds no checks of its
                // own.
                m_Owner.InsertTextFragment(m_LngNumber);
            }

            public override void ForceExecute(DevExpress.Utils.Commands.ICommandUIState state)
            {
                // The UI state is ignored, so the command runs whenever it is invoked.
                Execute();
            }

            protected override void UpdateUIStateCore(DevExpress.Utils.Commands.ICommandUIState state)
            {
            }

            public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId DescriptionStringId
            {
                // Returns the enum's zero value instead of a localized description; the menu
                // caption below does the same.
                get { return 0; }
            }

            public override DevExpress.XtraRichEdit.Localization.XtraRichEditStringId MenuCaptionStringId
            {
                get { return 0; }
            }
        }
    }
}
