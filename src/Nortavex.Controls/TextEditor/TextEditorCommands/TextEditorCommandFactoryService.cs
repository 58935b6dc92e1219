/*
 * Wraps another rich-edit command factory and substitutes the editor's own commands for paste,
 * copy, cut, picture insertion, font fore and back colour, and the bulleted and numbered list
 * toggles. Any other command id is passed to the wrapped service unchanged, so the control's
 * remaining commands keep working as before.
 */
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Services;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    class TextEditorCommandFactoryService : IRichEditCommandFactoryService
    {
        private readonly IRichEditCommandFactoryService service;
        private readonly RichEditControl control;

        /// <summary>
        /// Guard checks both arguments, so a null one throws here instead of failing later in
        /// CreateCommand.
        /// </summary>
        public TextEditorCommandFactoryService(RichEditControl control, IRichEditCommandFactoryService service)
        {
            DevExpress.Utils.Guard.ArgumentNotNull(control, "control");
            DevExpress.Utils.Guard.ArgumentNotNull(service, "service");
            this.control = control;
            this.service = service;
        }

        public RichEditCommand CreateCommand(RichEditCommandId id)
        {
            if (id == RichEditCommandId.PasteSelection)
            {
                return new TextEditorPasteSelectionCommand(control);
            }
            else if (id == RichEditCommandId.ToggleNumberingListItem)
            {
                // The list commands are built without a wrapper, so they always use
                // DefaultLineIndent for list paragraphs.
                return new TextEditorBulletedNumberingListCommand(control,
                    TextEditorBulletedNumberingListCommand.ListType.Number);
            }
            else if (id == RichEditCommandId.ToggleBulletedListItem)
            {
                return new TextEditorBulletedNumberingListCommand(control,
                    TextEditorBulletedNumberingListCommand.ListType.Bullet);
            }
            else if (id == RichEditCommandId.ChangeFontForeColor)
            {
                return new TextEditorChangeFontColorCommand(control);
            }
            else if (id == RichEditCommandId.ChangeFontBackColor)
            {
                return new TextEditorChangeFontBackColorCommand(control);
            }
            else if (id == RichEditCommandId.InsertPicture)
            {
                return new TextEditorInsertImageCommand(control);
            }
            else if (id == RichEditCommandId.CopySelection)
            {
                return new TextEditorCopySelectionCommand(control);
            }
            else if (id == RichEditCommandId.CutSelection)
            {
                return new TextEditorCutSelectionCommand(control);
            }

            return service.CreateCommand(id);
        }
    }
}
