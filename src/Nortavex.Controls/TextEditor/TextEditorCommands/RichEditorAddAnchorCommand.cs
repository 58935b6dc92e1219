namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using DevExpress.XtraRichEdit;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Utils;

    /// <summary>
    /// Command that adds an anchor.
    /// </summary>
    public class RichEditorAddAnchorCommand : BaseRichEditorAnchorCommand 
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RichEditorAddAnchorCommand"/> class.
        /// </summary>
        /// <param name="control">The text editor control.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        public RichEditorAddAnchorCommand(IRichEditControl control, IInteractiveContext interactiveContext) 
            : base(control, interactiveContext)
        {
        }

        /// <summary>
        /// Executes the command when interactive is avaliable.
        /// </summary>
        /// <param name="interactive">The interactive.</param>
        protected override void Execute(IAnchorsInteractive interactive)
        {
            // The current anchor names are passed so the dialog can work with existing names. An
            // empty result means the user cancelled, and nothing is created.
            string choiced = interactive.CreateAnchorName(this.GetAnchors());
            if (choiced.IsEmpty())
            {
                return;
            }

            var selection = this.Control.Document.Selection;
            // The new bookmark covers the current selection, which may be an empty range at the
            // caret.
            this.Control.Document.Bookmarks.Create(selection, choiced);
        }
    }
}
