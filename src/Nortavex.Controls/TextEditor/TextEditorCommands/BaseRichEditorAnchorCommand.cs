namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using DevExpress.Utils;
    using DevExpress.Utils.Commands;
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.API.Native;
    using DevExpress.XtraRichEdit.Commands;
    using DevExpress.XtraRichEdit.Localization;
    using Nortavex.BW2Client.Extensions;

    /// <summary>
    /// Base class for commands which work with anchor.
    /// </summary>
    public abstract class BaseRichEditorAnchorCommand : RichEditCommand
    {
        private readonly IInteractiveContext interactiveContext;

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseRichEditorAnchorCommand"/> class.
        /// </summary>
        /// <param name="control">The text editor control.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        public BaseRichEditorAnchorCommand(IRichEditControl control, IInteractiveContext interactiveContext)
            : base(control)
        {
            this.interactiveContext = interactiveContext;
        }

        /// <summary>
        /// Performs operation that is necessary when command is executed.
        /// </summary>
        public override void Execute()
        {
            // The derived Execute runs only inside the interactive context with an
            // IAnchorsInteractive instance.
            this.interactiveContext.ExecuteAsInteractive<IAnchorsInteractive>(interactive => this.Execute(interactive));
        }

        /// <summary>
        /// If it is implemented in the descendant, executes the command forcibly, without raising of the BeforeExecute event and checking the CanExecute() method.
        /// </summary>
        /// <param name="state">The command state.</param>
        public override void ForceExecute(ICommandUIState state)
        {
            // Forced execution goes through the same interactive path as Execute.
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

        /// <summary>
        /// Executes the command when interactive is avaliable.
        /// </summary>
        /// <param name="interactive">The interactive.</param>
        protected abstract void Execute(IAnchorsInteractive interactive);

        /// <summary>
        /// Gets the anchors of the document, keyed by their lower-case name.
        /// </summary>
        protected IDictionary<string, string> GetAnchors()
        {
            // Despite its name, this predicate keeps bookmarks whose names end in neither "_begin"
            // nor "_end", case-insensitively.
            bool isEndOrBegin(Bookmark anchor) =>
                !anchor.Name.EndsWithInvariantCultureIgnoreCase("_begin") &&
                !anchor.Name.EndsWithInvariantCultureIgnoreCase("_end");

            // Keys are lower-cased with the invariant culture so lookups ignore case. Two bookmark
            // names that differ only by case share one key, and the first of them is kept.
            string toDictionaryKey(Bookmark b) =>
                b.Name.ToLower(CultureInfo.InvariantCulture);

            string toDictionaryValue(Bookmark b) =>
                b.Name;

            // Maps each lower-case key to the bookmark's real name, which the delete command uses
            // to find the bookmark.
            return this.Control.Document.Bookmarks
                .Where(isEndOrBegin)
                .GroupBy(toDictionaryKey)
                .ToDictionary(g => g.Key, g => toDictionaryValue(g.First()));
        }
    }
}
