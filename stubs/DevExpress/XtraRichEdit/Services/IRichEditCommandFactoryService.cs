// Stand-in for DevExpress (no registry serves it): makes the rich edit control's commands by id
// (the control runs the commands of its shortcut keys through it).
using DevExpress.XtraRichEdit.Commands;

namespace DevExpress.XtraRichEdit.Services
{
	public interface IRichEditCommandFactoryService
	{
		/// <summary>The command, or null for an id this stand-in has no command for.</summary>
		RichEditCommand CreateCommand(RichEditCommandId id);
	}

	public class RichEditCommandFactoryService : IRichEditCommandFactoryService
	{
		private readonly IRichEditControl control;

		public RichEditCommandFactoryService(IRichEditControl control)
		{
			this.control = control;
		}

		public virtual RichEditCommand CreateCommand(RichEditCommandId id)
		{
			switch (id)
			{
				case RichEditCommandId.Undo: return new UndoCommand(control);
				case RichEditCommandId.Redo: return new RedoCommand(control);
				case RichEditCommandId.CutSelection: return new CutSelectionCommand(control);
				case RichEditCommandId.CopySelection: return new CopySelectionCommand(control);
				case RichEditCommandId.PasteSelection: return new PasteSelectionCommand(control);
				case RichEditCommandId.InsertPicture: return new InsertPictureCommand(control);
				case RichEditCommandId.ToggleFontBold: return new ToggleFontBoldCommand(control);
				case RichEditCommandId.ToggleFontItalic: return new ToggleFontItalicCommand(control);
				case RichEditCommandId.ToggleFontUnderline: return new ToggleFontUnderlineCommand(control);
				case RichEditCommandId.ToggleFontSuperscript: return new ToggleFontSuperscriptCommand(control);
				// Increase and Decrease change the size by a fixed 2 points in this stub, while
				// DevExpress steps to the next size in its list of predefined font sizes.
				case RichEditCommandId.IncreaseFontSize: return new ChangeFontSizeCommand(control, 2f);
				case RichEditCommandId.DecreaseFontSize: return new ChangeFontSizeCommand(control, -2f);
				case RichEditCommandId.IncrementFontSize: return new ChangeFontSizeCommand(control, 1f);
				case RichEditCommandId.DecrementFontSize: return new ChangeFontSizeCommand(control, -1f);
				case RichEditCommandId.ClearFormatting: return new ClearFormattingCommand(control);
				case RichEditCommandId.ChangeFontForeColor: return new ChangeFontColorCommand(control);
				case RichEditCommandId.ChangeFontBackColor: return new ChangeFontBackColorCommand(control);
				case RichEditCommandId.ToggleParagraphAlignmentLeft: return new ToggleParagraphAlignmentLeftCommand(control);
				case RichEditCommandId.ToggleParagraphAlignmentCenter: return new ToggleParagraphAlignmentCenterCommand(control);
				case RichEditCommandId.ToggleParagraphAlignmentRight: return new ToggleParagraphAlignmentRightCommand(control);
				case RichEditCommandId.ToggleParagraphAlignmentJustify: return new ToggleParagraphAlignmentJustifyCommand(control);
				case RichEditCommandId.IncrementIndent: return new IncrementIndentCommand(control);
				case RichEditCommandId.DecrementIndent: return new DecrementIndentCommand(control);
				case RichEditCommandId.ToggleNumberingListItem: return new ToggleSimpleNumberingListCommand(control);
				case RichEditCommandId.ShowFontForm: return new ShowFontFormCommand(control);
				case RichEditCommandId.ShowParagraphForm: return new ShowParagraphFormCommand(control);
				case RichEditCommandId.InsertEmDash: return new InsertTextCommand(control, "\u2014");
				case RichEditCommandId.InsertEnDash: return new InsertTextCommand(control, "\u2013");
				case RichEditCommandId.InsertLineBreak: return new InsertTextCommand(control, "\v");
				case RichEditCommandId.InsertNonBreakingSpace: return new InsertTextCommand(control, "\u00A0");
			}
			return null;
		}
	}
}
