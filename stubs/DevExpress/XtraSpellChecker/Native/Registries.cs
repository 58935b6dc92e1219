// Stand-in for DevExpress (no registry serves it): which text controller and which text box finder
// the spell checker uses for a kind of edit control.
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace DevExpress.XtraSpellChecker.Native
{
	public class ClassRegistry
	{
		private readonly Dictionary<Type, Type> classes = new Dictionary<Type, Type>();

		public void RegisterClass(Type controlType, Type handlerType) => classes[controlType] = handlerType;
	}

	public class SpellCheckTextControllersManager : ClassRegistry
	{
		public static SpellCheckTextControllersManager Default { get; } = new SpellCheckTextControllersManager();
	}

	public class SpellCheckTextBoxBaseFinderManager : ClassRegistry
	{
		public static SpellCheckTextBoxBaseFinderManager Default { get; } = new SpellCheckTextBoxBaseFinderManager();
	}

	/// <summary>Reads and writes the text of a plain text edit.</summary>
	public class SimpleTextEditTextController
	{
		private readonly Control control;

		public SimpleTextEditTextController(Control control)
		{
			this.control = control;
		}

		public string Text
		{
			get => control.Text;
			set => control.Text = value;
		}
	}

	/// <summary>Finds the text box of a memo edit (the memo edit is one).</summary>
	public class MemoEditTextBoxFinder
	{
	}
}
