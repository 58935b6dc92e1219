namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using DevExpress.Utils.Commands;
    using DevExpress.XtraRichEdit.Commands;
    using DevExpress.XtraRichEdit.Localization;

    /// <summary>
    /// Represents command to edit HTML.
    /// </summary>
    public class HTMLTextEditorEditHTMLCommand : RichEditCommand
    {
        private HTMLTextEditorControl m_Owner;

        /// <summary>
        /// Initializes a new instance of the <see cref="HTMLTextEditorEditHTMLCommand"/> class.
        /// </summary>
        /// <param name="owner">The owner control.</param>
        public HTMLTextEditorEditHTMLCommand(HTMLTextEditorControl owner)
            : base(owner.TextEditor)
        {
            // The owner is kept so that executing the command can change the owner's mode instead
            // of editing the document.
            this.m_Owner = owner;
        }

        /// <summary>
        /// Performs operation that is necessary when command is executed.
        /// </summary>
        public override void Execute()
        {
            // Switches the owner control to the HTML source editor; the command itself does not
            // touch the document.
            this.m_Owner.SwitchControlMode(HTMLTextEditorControl.ControlMode.SourceEditor);
        }

        /// <summary>
        /// If it is implemented in the descendant, executes the command forcibly, without raising of the BeforeExecute event and checking the CanExecute() method.
        /// </summary>
        public override void ForceExecute(ICommandUIState state)
        {
            // Forced execution skips CanExecute and just switches mode.
            this.Execute();
        }

        /// <summary>
        /// Updates the command UI state.
        /// </summary>
        /// <param name="state">The command state.</param>
        protected override void UpdateUIStateCore(ICommandUIState state)
        {
        }

        /// <summary>
        /// When is overridden in a derived class, returns the die command's description string identifier.
        /// </summary>
        /// <value>A <see cref="XtraRichEditStringId"/> value that is the die command's description string identifier.</value>
        public override XtraRichEditStringId DescriptionStringId
        {
            get
            {
                // No caption or description identifiers are supplied; default values are returned.
                return default(XtraRichEditStringId);
            }
        }

        /// <summary>
        /// When is overridden in a derived class, returns the die command's menu caption string identifier.
        /// </summary>
        /// <value>A <see cref="XtraRichEditStringId"/> value that is the die command's menu caption string identifier.</value>
        public override XtraRichEditStringId MenuCaptionStringId
        {
            get
            {
                return default(XtraRichEditStringId);
            }
        }
    }
}
