namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.API.Native;
    using Nortavex.BW2Client.Extensions;

    /// <summary>
    /// Command that inserts the hyperlink.
    /// </summary>
    public class RichEditorInsertHyperlinkCommand : TextEditorHyperlinkCommandBase
    {
        private readonly IInteractiveContext interactiveContext;

        /// <summary>
        /// Initializes a new instance of the <see cref="RichEditorInsertHyperlinkCommand"/> class.
        /// </summary>
        /// <param name="control">The text editor control.</param>
        /// <param name="owner">The text editor.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        public RichEditorInsertHyperlinkCommand(IRichEditControl control, ITextEditControl owner, IInteractiveContext interactiveContext)
            : base(control, owner)
        {
            this.interactiveContext = interactiveContext;
        }

        /// <summary>
        /// If the value is true, the command is executed. Otherwise, the command will not be executed.
        /// </summary>
        public override bool CanExecute()
        {
            return this.GetHyperlinkUnderCaretOrInSelection() == null;
        }

        /// <summary>
        /// Performs operation that is necessary when command is executed.
        /// </summary>
        public override void Execute()
        {
            this.interactiveContext.ExecuteAsInteractive<IHyperlinkInteractive>(interactive =>
            {
                // Null from the dialog means the user cancelled, and nothing is inserted.
                SelectHyperlinkRequest request = GetSelectHyperlinkRequest();
                HyperlinkInfo linkInfo = interactive.SelectHyperlink(request);
                if (linkInfo == null)
                {
                    return;
                }

                // The start is captured before any replacement so the hyperlink begins where the
                // selection began.
                var startIndex = this.Control.Document.Selection.Start.ToInt();

                int hyperlinkLength = 0;

                // When the selection holds an image, the selection is kept and linked as it is
                // instead of being replaced with text.
                if (this.Control.Document.Images.Get(this.Control.Document.Selection).Count > 0)
                {
                    hyperlinkLength = this.Control.Document.Selection.Length;
                }
                else
                {
                    this.Control.Document.BeginUpdate();
                    try
                    {
                        this.Control.Document.Replace(this.Control.Document.Selection, linkInfo.Text);
                    }
                    finally
                    {
                        this.Control.Document.EndUpdate();
                    }

                    // For text, the link covers exactly the inserted text. Replacing "abc" with
                    // "Home" gives length 4.
                    hyperlinkLength = linkInfo.Text.Length; 
                }

                Hyperlink newHyperlink = this.Control.Document.Hyperlinks.Create(this.Control.Document.CreatePosition(startIndex), hyperlinkLength);
                this.UpdateHyperlink(newHyperlink, linkInfo);
            });
        }
    }
}
