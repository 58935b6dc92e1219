namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using System.Collections.Generic;
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.API.Native;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Utils;

    /// <summary>
    /// Command that deletes an anchor.
    /// </summary>
    public class RichEditorDeleteAnchorCommand : BaseRichEditorAnchorCommand
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RichEditorDeleteAnchorCommand"/> class.
        /// </summary>
        /// <param name="control">The text editor control.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        public RichEditorDeleteAnchorCommand(IRichEditControl control, IInteractiveContext interactiveContext)
            : base(control, interactiveContext)
        {
        }

        /// <summary>
        /// Executes the command when interactive is avaliable.
        /// </summary>
        /// <param name="interactive">The interactive.</param>
        protected override void Execute(IAnchorsInteractive interactive)
        {
            // The same dictionary is used for the dialog and for the lookups below, so the chosen
            // keys match it.
            IDictionary<string, string> anchors = this.GetAnchors();

            // An empty result means nothing was chosen and no bookmark is removed.
            var choiced = interactive.DeleteAnchors(anchors);
            if (choiced.IsEmpty())
            {
                return;
            }

            foreach (var anchor in choiced)
            {
                // Each chosen value is treated as a lower-case key and mapped back to the real,
                // case-preserving bookmark name.
                var key = anchors[anchor];
                var bookmark = this.Control.Document.Bookmarks[key];
                this.Control.Document.Bookmarks.Remove(bookmark);
            }
        }
    }
}
