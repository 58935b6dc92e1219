namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using System.Windows.Forms;
    using DevExpress.Utils.Commands;
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.Commands;

    /// <summary>Represents a TextEditor change font back color command.</summary>
    public class TextEditorChangeFontBackColorCommand : ChangeFontBackColorCommand
    {
        /// <summary>Initializes a new instance of the TextEditorChangeFontBackColorCommand class.</summary>
        /// <param name="control">Indicates the control.</param>
        public TextEditorChangeFontBackColorCommand(IRichEditControl control) : base(control) { }

        /// <summary>Executes command.</summary>
        public override void Execute()
        {
            // The cast result is used without a null check, so the default state must be
            // value-based.
            IValueBasedCommandUIState<System.Drawing.Color> state = CreateDefaultCommandUIState() as IValueBasedCommandUIState<System.Drawing.Color>;

            // Enabled is forced on so that ForceExecute applies the colour even when the state
            // reports the command as disabled.
            if (!state.Enabled)
            {
                state.Enabled = true;
            }

            var dlg = new ColorDialog();
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                state.Value = dlg.Color;
                // Nothing changes if the dialog is cancelled.
                ForceExecute(state);
            }
        }
    }
}
