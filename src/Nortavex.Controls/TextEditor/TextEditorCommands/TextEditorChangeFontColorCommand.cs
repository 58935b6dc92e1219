/*
 * Lets the user pick a text colour in a standard colour dialog and applies it through the base
 * font colour command, using ForceExecute so it runs even when the UI state reports the command as
 * disabled.
 */
namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using System.Windows.Forms;
    using DevExpress.Utils.Commands;
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.Commands;

    /// <summary>Represents a TextEditor change font color command.</summary>
    public class TextEditorChangeFontColorCommand : ChangeFontColorCommand
    {
        /// <summary>Initializes a new instance of the TextEditorChangeFontColorCommand class.</summary>
        /// <param name="control">Indicates the control.</param>
        public TextEditorChangeFontColorCommand(IRichEditControl control)
            : base(control)
        {
        }

        /// <summary>Executes command.</summary>
        public override void Execute()
        {
            ICommandUIState uistate = this.CreateDefaultCommandUIState();

            // The state is refreshed before Enabled is forced on.
            UpdateUIState(uistate);
            if (!uistate.Enabled)
            {
                uistate.Enabled = true;
            }
            var dlg = new ColorDialog();
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                // Cancelling the dialog leaves the text unchanged.
                uistate.EditValue = dlg.Color;
                ForceExecute(uistate);
            }
        }
    }
}
