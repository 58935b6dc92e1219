// Stand-in for DevExpress (no registry serves it): a command of the rich edit control, working on
// the control's document. Execute runs ForceExecute with a fresh UI state when the command can run.
using System.Collections.Generic;
using DevExpress.Utils.Commands;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Localization;

namespace DevExpress.XtraRichEdit.Commands
{
	public abstract class RichEditCommand
	{
		protected RichEditCommand(IRichEditControl control)
		{
			Control = control;
		}

		public IRichEditControl Control { get; }

		public abstract XtraRichEditStringId MenuCaptionStringId { get; }
		public abstract XtraRichEditStringId DescriptionStringId { get; }

		public virtual RichEditCommandId Id => RichEditCommandId.None;

		public virtual ICommandUIState CreateDefaultCommandUIState() => new DefaultCommandUIState();

		public void UpdateUIState(ICommandUIState state)
		{
			state.Enabled = !Control.ReadOnly || !ChangesDocument;
			UpdateUIStateCore(state);
		}

		protected abstract void UpdateUIStateCore(ICommandUIState state);

		/// <summary>Whether the command edits the document (and so is off in a read-only control).</summary>
		protected virtual bool ChangesDocument => true;

		public virtual bool CanExecute()
		{
			var state = CreateDefaultCommandUIState();
			UpdateUIState(state);
			return state.Enabled;
		}

		public virtual void Execute()
		{
			var state = CreateDefaultCommandUIState();
			UpdateUIState(state);
			if (state.Enabled)
				ForceExecute(state);
		}

		public abstract void ForceExecute(ICommandUIState state);

		/// <summary>The selection, or the word at the caret when nothing is selected.</summary>
		internal DocumentRange SelectionOrWord()
		{
			var document = Control.Document;
			var selection = document.Selection;
			if (selection.Length > 0)
				return selection;
			int caret = selection.Start.ToInt(), start = caret, end = caret;
			var chars = ((NativeDocument)document).Model.Elems;
			while (start > 0 && char.IsLetterOrDigit(chars[start - 1].Ch)) start--;
			while (end < chars.Count && char.IsLetterOrDigit(chars[end].Ch)) end++;
			return document.CreateRange(start, end - start);
		}
	}

	/// <summary>A command whose work is done in ExecuteCore.</summary>
	public abstract class RichEditSimpleCommand : RichEditCommand
	{
		protected RichEditSimpleCommand(IRichEditControl control) : base(control)
		{
		}

		public override XtraRichEditStringId MenuCaptionStringId => XtraRichEditStringId.None;
		public override XtraRichEditStringId DescriptionStringId => XtraRichEditStringId.None;

		protected override void UpdateUIStateCore(ICommandUIState state)
		{
		}

		public override void ForceExecute(ICommandUIState state) => ExecuteCore();

		protected abstract void ExecuteCore();
	}

	/// <summary>A command that runs other commands in turn.</summary>
	public abstract class MultiCommand : RichEditCommand
	{
		protected MultiCommand(IRichEditControl control) : base(control)
		{
		}

		public override XtraRichEditStringId MenuCaptionStringId => XtraRichEditStringId.None;
		public override XtraRichEditStringId DescriptionStringId => XtraRichEditStringId.None;

		protected List<RichEditCommand> Commands { get; private set; }

		protected virtual void CreateCommands()
		{
			Commands = new List<RichEditCommand>();
		}

		protected override void UpdateUIStateCore(ICommandUIState state)
		{
			if (Commands == null)
				CreateCommands();
			foreach (var command in Commands)
				state.Enabled &= command.CanExecute();
		}

		public override void ForceExecute(ICommandUIState state)
		{
			if (Commands == null)
				CreateCommands();
			foreach (var command in Commands)
				command.ForceExecute(state);
		}
	}
}
