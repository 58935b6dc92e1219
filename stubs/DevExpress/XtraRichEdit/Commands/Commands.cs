// Stand-in for DevExpress (no registry serves it): the rich edit control's own commands, working on
// its document: undo and redo, the clipboard, character and paragraph formatting, lists, pictures
// and the font and paragraph dialogs.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils.Commands;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Internal;
using DevExpress.Office.Utils;

namespace DevExpress.XtraRichEdit.Commands
{
	public class UndoCommand : RichEditSimpleCommand
	{
		public UndoCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.Undo;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Enabled &= (Control as RichEditControl)?.CanUndo == true;
		protected override void ExecuteCore() => (Control as RichEditControl)?.Undo();
	}

	public class RedoCommand : RichEditSimpleCommand
	{
		public RedoCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.Redo;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Enabled &= (Control as RichEditControl)?.CanRedo == true;
		protected override void ExecuteCore() => (Control as RichEditControl)?.Redo();
	}

	/// <summary>Puts the selection on the clipboard as RTF, HTML and text.</summary>
	public class CopySelectionCommand : RichEditSimpleCommand
	{
		public CopySelectionCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.CopySelection;
		protected override bool ChangesDocument => false;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Enabled &= Control.Document.Selection.Length > 0;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			var data = new DataObject();
			data.SetData(OfficeDataFormats.Rtf, document.GetRtfText(document.Selection));
			data.SetData(OfficeDataFormats.UnicodeText, document.GetText(document.Selection));
			data.SetData(OfficeDataFormats.Html, ClipboardFormatHtmlHelper.GetHtmlClipboardFormat(document.GetHtmlText(document.Selection, null)));
			Clipboard.SetDataObject(data, false);
		}
	}

	public class DeleteSelectionCommand : RichEditSimpleCommand
	{
		public DeleteSelectionCommand(IRichEditControl control) : base(control) { }
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Enabled &= Control.Document.Selection.Length > 0;
		protected override void ExecuteCore() => Control.Document.Delete(Control.Document.Selection);
	}

	/// <summary>Copies the selection, then deletes it.</summary>
	public class CutSelectionCommand : MultiCommand
	{
		public CutSelectionCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.CutSelection;

		protected override void CreateCommands()
		{
			base.CreateCommands();
			Commands.Add(new CopySelectionCommand(Control));
			Commands.Add(new DeleteSelectionCommand(Control));
		}
	}

	/// <summary>Replaces the selection with the clipboard's RTF, HTML or text, in that order.</summary>
	public class PasteSelectionCommand : RichEditSimpleCommand
	{
		public PasteSelectionCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.PasteSelection;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			var data = Clipboard.GetDataObject();
			if (data == null)
				return;
			document.BeginUpdate();
			try
			{
				// Only RTF, plain text and HTML are read from the clipboard, so a clipboard that
				// holds only a picture pastes nothing here, while DevExpress pastes pictures too.
				var position = document.Replace(document.Selection, string.Empty).Start;
				DocumentRange inserted;
				if (data.GetDataPresent(OfficeDataFormats.Rtf))
					inserted = document.InsertRtfText(position, (string)data.GetData(OfficeDataFormats.Rtf));
				else if (data.GetDataPresent(OfficeDataFormats.UnicodeText))
					inserted = document.InsertText(position, (string)data.GetData(OfficeDataFormats.UnicodeText));
				else if (data.GetDataPresent(OfficeDataFormats.Html))
					inserted = document.InsertHtmlText(position, ClipboardFormatHtmlHelper.GetHtml((string)data.GetData(OfficeDataFormats.Html)));
				else
					return;
				document.CaretPosition = inserted.End;
			}
			finally
			{
				document.EndUpdate();
			}
		}
	}

	/// <summary>Changes a character property of the selection (or the word at the caret).</summary>
	public abstract class ChangeCharacterCommand : RichEditSimpleCommand
	{
		protected ChangeCharacterCommand(IRichEditControl control) : base(control) { }

		protected void Change(Action<CharacterProperties> change)
		{
			var document = Control.Document;
			var properties = document.BeginUpdateCharacters(SelectionOrWord());
			try
			{
				change(properties);
			}
			finally
			{
				document.EndUpdateCharacters(properties);
			}
		}

		protected T Current<T>(Func<CharacterProperties, T> read)
		{
			var document = Control.Document;
			var properties = document.BeginUpdateCharacters(SelectionOrWord());
			try
			{
				return read(properties);
			}
			finally
			{
				document.EndUpdateCharacters(properties);
			}
		}
	}

	public class ToggleFontBoldCommand : ChangeCharacterCommand
	{
		public ToggleFontBoldCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleFontBold;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Checked = Current(p => p.Bold) == true;
		protected override void ExecuteCore() { bool on = Current(p => p.Bold) != true; Change(p => p.Bold = on); }
	}

	public class ToggleFontItalicCommand : ChangeCharacterCommand
	{
		public ToggleFontItalicCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleFontItalic;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Checked = Current(p => p.Italic) == true;
		protected override void ExecuteCore() { bool on = Current(p => p.Italic) != true; Change(p => p.Italic = on); }
	}

	public class ToggleFontUnderlineCommand : ChangeCharacterCommand
	{
		public ToggleFontUnderlineCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleFontUnderline;
		private bool IsOn => (Current(p => p.Underline) ?? UnderlineType.None) != UnderlineType.None;
		protected override void UpdateUIStateCore(ICommandUIState state) => state.Checked = IsOn;
		protected override void ExecuteCore() { bool on = !IsOn; Change(p => p.Underline = on ? UnderlineType.Single : UnderlineType.None); }
	}

	public class ToggleFontSuperscriptCommand : ChangeCharacterCommand
	{
		public ToggleFontSuperscriptCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleFontSuperscript;
		/// <summary>
		/// No UpdateUIStateCore override here, so Checked is never set for superscript text, while
		/// the DevExpress command reports it checked the way the bold and italic toggles here do.
		/// </summary>
		protected override void ExecuteCore() { bool on = Current(p => p.Superscript) != true; Change(p => p.Superscript = on); }
	}

	/// <summary>Changes the font size of the selection by a step in points.</summary>
	public class ChangeFontSizeCommand : ChangeCharacterCommand
	{
		private readonly float step;
		public ChangeFontSizeCommand(IRichEditControl control, float step) : base(control) { this.step = step; }

		protected override void ExecuteCore()
		{
			float size = Current(p => p.FontSize) ?? Control.Document.DefaultCharacterProperties.FontSize ?? 11f;
			Change(p => p.FontSize = Math.Max(1f, size + step));
		}
	}

	public class ClearFormattingCommand : ChangeCharacterCommand
	{
		public ClearFormattingCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ClearFormatting;
		protected override void ExecuteCore() => Change(p => p.Reset());
	}

	/// <summary>Sets the fore colour given as the UI state's value.</summary>
	public class ChangeFontColorCommand : ChangeCharacterCommand
	{
		public ChangeFontColorCommand(IRichEditControl control) : base(control) { }
		public override ICommandUIState CreateDefaultCommandUIState() => new DefaultValueBasedCommandUIState<Color>();
		public override RichEditCommandId Id => RichEditCommandId.ChangeFontForeColor;
		public override void ForceExecute(ICommandUIState state) { if (state.EditValue is Color c) Change(p => p.ForeColor = c); }
		protected override void ExecuteCore() { }
	}

	/// <summary>Sets the back colour given as the UI state's value.</summary>
	public class ChangeFontBackColorCommand : ChangeCharacterCommand
	{
		public ChangeFontBackColorCommand(IRichEditControl control) : base(control) { }
		public override ICommandUIState CreateDefaultCommandUIState() => new DefaultValueBasedCommandUIState<Color>();
		public override RichEditCommandId Id => RichEditCommandId.ChangeFontBackColor;
		public override void ForceExecute(ICommandUIState state) { if (state.EditValue is Color c) Change(p => p.BackColor = c); }
		protected override void ExecuteCore() { }
	}

	/// <summary>Inserts text (a dash, a line break, a non-breaking space) at the selection.</summary>
	public class InsertTextCommand : RichEditSimpleCommand
	{
		private readonly string text;
		public InsertTextCommand(IRichEditControl control, string text) : base(control) { this.text = text; }

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			var inserted = document.Replace(document.Selection, text);
			document.CaretPosition = inserted.End;
		}
	}

	/// <summary>Sets the alignment of the selected paragraphs; when they have it already, left.</summary>
	public abstract class ToggleParagraphAlignmentCommand : RichEditSimpleCommand
	{
		protected ToggleParagraphAlignmentCommand(IRichEditControl control) : base(control) { }
		protected abstract ParagraphAlignment Alignment { get; }

		private bool IsOn => Control.Document.Paragraphs.Get(Control.Document.Selection).All(p => p.Alignment == Alignment);

		protected override void UpdateUIStateCore(ICommandUIState state) => state.Checked = IsOn;

		protected override void ExecuteCore()
		{
			var alignment = IsOn ? ParagraphAlignment.Left : Alignment;
			var document = Control.Document;
			var properties = document.BeginUpdateParagraphs(document.Selection);
			properties.Alignment = alignment;
			document.EndUpdateParagraphs(properties);
		}
	}

	public class ToggleParagraphAlignmentLeftCommand : ToggleParagraphAlignmentCommand
	{
		public ToggleParagraphAlignmentLeftCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleParagraphAlignmentLeft;
		protected override ParagraphAlignment Alignment => ParagraphAlignment.Left;
	}

	public class ToggleParagraphAlignmentCenterCommand : ToggleParagraphAlignmentCommand
	{
		public ToggleParagraphAlignmentCenterCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleParagraphAlignmentCenter;
		protected override ParagraphAlignment Alignment => ParagraphAlignment.Center;
	}

	public class ToggleParagraphAlignmentRightCommand : ToggleParagraphAlignmentCommand
	{
		public ToggleParagraphAlignmentRightCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleParagraphAlignmentRight;
		protected override ParagraphAlignment Alignment => ParagraphAlignment.Right;
	}

	public class ToggleParagraphAlignmentJustifyCommand : ToggleParagraphAlignmentCommand
	{
		public ToggleParagraphAlignmentJustifyCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleParagraphAlignmentJustify;
		protected override ParagraphAlignment Alignment => ParagraphAlignment.Justify;
	}

	/// <summary>Moves the selected paragraphs' left indent by half an inch (150 document units).</summary>
	public class IncrementIndentCommand : RichEditSimpleCommand
	{
		protected virtual float Step => 150f;
		public IncrementIndentCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.IncrementIndent;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			document.BeginUpdate();
			try
			{
				foreach (var paragraph in document.Paragraphs.Get(document.Selection))
					paragraph.LeftIndent = Math.Max(0f, paragraph.LeftIndent + Step);
			}
			finally
			{
				document.EndUpdate();
			}
		}
	}

	public class DecrementIndentCommand : IncrementIndentCommand
	{
		protected override float Step => -150f;
		public DecrementIndentCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.DecrementIndent;
	}

	/// <summary>Puts the selected paragraphs into a numbered list, or takes them out of it.</summary>
	public class ToggleSimpleNumberingListCommand : RichEditSimpleCommand
	{
		public ToggleSimpleNumberingListCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ToggleNumberingListItem;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			var paragraphs = document.Paragraphs.Get(document.Selection);
			bool inList = paragraphs.All(p => p.ListIndex >= 0 && document.NumberingLists[p.ListIndex].Levels[0].NumberingFormat == NumberingFormat.Decimal);
			int list = -1;
			if (!inList)
			{
				var abstractList = document.AbstractNumberingLists.Add();
				abstractList.Levels[0].NumberingFormat = NumberingFormat.Decimal;
				list = document.NumberingLists.Add(abstractList.Index).Index;
			}
			document.BeginUpdate();
			try
			{
				foreach (var paragraph in paragraphs)
					paragraph.ListIndex = list;
			}
			finally
			{
				document.EndUpdate();
			}
		}
	}

	/// <summary>Asks for a picture file and inserts it at the caret.</summary>
	public class InsertPictureCommand : RichEditSimpleCommand
	{
		public InsertPictureCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.InsertPicture;

		protected override void ExecuteCore()
		{
			using (var dialog = new OpenFileDialog { Filter = "Pictures|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.ico|All files|*.*" })
				if (dialog.ShowDialog() == DialogResult.OK)
					Control.Document.Images.Insert(Control.Document.CaretPosition, DocumentImageSource.FromUri(dialog.FileName, null));
		}
	}

	/// <summary>Shows the font dialog for the selection.</summary>
	public class ShowFontFormCommand : ChangeCharacterCommand
	{
		public ShowFontFormCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ShowFontForm;

		protected override void ExecuteCore()
		{
			string name = Current(p => p.FontName) ?? Control.Document.DefaultCharacterProperties.FontName ?? "Arial";
			float size = Current(p => p.FontSize) ?? Control.Document.DefaultCharacterProperties.FontSize ?? 11f;
			var style = (Current(p => p.Bold) == true ? FontStyle.Bold : 0) | (Current(p => p.Italic) == true ? FontStyle.Italic : 0);
			// The standard WinForms FontDialog is shown here, not the DevExpress font form with
			// its underline styles and other effects. The dialog opens with only bold and italic
			// set, so it shows an existing underline or strikeout as off. On OK, that underline or
			// strikeout becomes None, and only single lines can be chosen.
			using (var dialog = new FontDialog { Font = new Font(name, size, style), ShowColor = true, Color = Current(p => p.ForeColor) ?? Color.Black })
			{
				if (dialog.ShowDialog() != DialogResult.OK)
					return;
				Change(p =>
				{
					p.FontName = dialog.Font.Name;
					p.FontSize = dialog.Font.SizeInPoints;
					p.Bold = dialog.Font.Bold;
					p.Italic = dialog.Font.Italic;
					p.Underline = dialog.Font.Underline ? UnderlineType.Single : UnderlineType.None;
					p.Strikeout = dialog.Font.Strikeout ? StrikeoutType.Single : StrikeoutType.None;
					p.ForeColor = dialog.Color;
				});
			}
		}
	}

	/// <summary>Shows a dialog for the alignment and the indents of the selected paragraphs.</summary>
	public class ShowParagraphFormCommand : RichEditSimpleCommand
	{
		public ShowParagraphFormCommand(IRichEditControl control) : base(control) { }
		public override RichEditCommandId Id => RichEditCommandId.ShowParagraphForm;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			var properties = document.BeginUpdateParagraphs(document.Selection);
			try
			{
				// This form offers only the alignment and the left and first-line indents, unlike
				// the DevExpress paragraph form, which also sets the right indent and spacing.
				// Indents convert at 300 document units per inch: 150 units show as 150 × 25.4 /
				// 300 = 12.7 mm, and 12.7 mm goes back to 150 units.
				using (var form = new Form { Text = "Paragraph", FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, ClientSize = new Size(260, 130), StartPosition = FormStartPosition.CenterParent })
				{
					var alignment = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Location = new Point(110, 10), Width = 140 };
					alignment.Items.AddRange(Enum.GetNames(typeof(ParagraphAlignment)));
					alignment.SelectedItem = (properties.Alignment ?? ParagraphAlignment.Left).ToString();
					// Indents are shown in millimetres.
					var left = new NumericUpDown { Location = new Point(110, 40), Width = 140, DecimalPlaces = 1, Maximum = 500, Value = (decimal)Math.Round((properties.LeftIndent ?? 0) * 25.4f / 300f, 1) };
					var first = new NumericUpDown { Location = new Point(110, 70), Width = 140, DecimalPlaces = 1, Minimum = -500, Maximum = 500, Value = (decimal)Math.Round((properties.FirstLineIndent ?? 0) * 25.4f / 300f, 1) };
					var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(94, 100) };
					var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(175, 100) };
					form.Controls.AddRange(new Control[]
					{
						new Label { Text = "Alignment", Location = new Point(10, 13), AutoSize = true }, alignment,
						new Label { Text = "Left (mm)", Location = new Point(10, 43), AutoSize = true }, left,
						new Label { Text = "First line (mm)", Location = new Point(10, 73), AutoSize = true }, first, ok, cancel
					});
					form.AcceptButton = ok;
					form.CancelButton = cancel;
					if (form.ShowDialog() != DialogResult.OK)
						return;
					properties.Alignment = (ParagraphAlignment)Enum.Parse(typeof(ParagraphAlignment), (string)alignment.SelectedItem);
					properties.LeftIndent = (float)left.Value * 300f / 25.4f;
					properties.FirstLineIndent = (float)first.Value * 300f / 25.4f;
				}
			}
			finally
			{
				document.EndUpdateParagraphs(properties);
			}
		}
	}

	/// <summary>Prints the document's text, page by page, after the print dialog.</summary>
	public class PrintCommand : RichEditSimpleCommand
	{
		public PrintCommand(IRichEditControl control) : base(control) { }
		protected override bool ChangesDocument => false;

		protected override void ExecuteCore()
		{
			// Only the plain text is printed, line by line, in the default font and in black, with
			// no pictures, tables or character formatting, while the DevExpress command prints the
			// laid-out document. CRLF is turned into LF first so that Split leaves no stray
			// carriage returns.
			var lines = Control.Document.Text.Replace("\r\n", "\n").Split('\n');
			var properties = Control.Document.DefaultCharacterProperties;
			using (var font = new Font(properties.FontName ?? "Arial", properties.FontSize ?? 11f))
			using (var printDocument = new System.Drawing.Printing.PrintDocument())
			using (var dialog = new PrintDialog { Document = printDocument, UseEXDialog = true })
			{
				int next = 0;
				printDocument.PrintPage += (s, e) =>
				{
					float y = e.MarginBounds.Top;
					while (next < lines.Length)
					{
						var size = e.Graphics.MeasureString(lines[next].Length == 0 ? " " : lines[next], font, e.MarginBounds.Width);
						// A line that would pass the bottom margin moves to the next page, except
						// when it is the first on a page, so a line taller than the page still
						// prints and the page loop always advances.
						if (y + size.Height > e.MarginBounds.Bottom && y > e.MarginBounds.Top)
							break;
						e.Graphics.DrawString(lines[next], font, Brushes.Black, new RectangleF(e.MarginBounds.Left, y, e.MarginBounds.Width, size.Height));
						y += size.Height;
						next++;
					}
					// next lives outside the handler, so each PrintPage call resumes at the first
					// line the previous page could not fit.
					e.HasMorePages = next < lines.Length;
				};
				if (dialog.ShowDialog() == DialogResult.OK)
					printDocument.Print();
			}
		}
	}

	/// <summary>Asks for a text and selects its next occurrence after the selection (from the start when there is none).</summary>
	public class FindCommand : RichEditSimpleCommand
	{
		public FindCommand(IRichEditControl control) : base(control) { }
		protected override bool ChangesDocument => false;

		protected override void ExecuteCore()
		{
			var document = Control.Document;
			// A small form with one text box, prefilled with the selected text, is shown here
			// instead of the DevExpress find and replace dialog. The search starts at the
			// selection's end and wraps to the first match.
			using (var form = new Form { Text = "Find", FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, ClientSize = new Size(300, 70), StartPosition = FormStartPosition.CenterParent })
			{
				var text = new TextBox { Location = new Point(10, 10), Width = 280, Text = document.GetText(document.Selection) };
				var ok = new Button { Text = "Find next", DialogResult = DialogResult.OK, Location = new Point(134, 38) };
				var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(215, 38) };
				form.Controls.AddRange(new Control[] { text, ok, cancel });
				form.AcceptButton = ok;
				form.CancelButton = cancel;
				if (form.ShowDialog() != DialogResult.OK)
					return;
				var found = document.FindAll(text.Text, SearchOptions.None);
				int after = document.Selection.End.ToInt();
				var next = found.FirstOrDefault(r => r.Start.ToInt() >= after) ?? found.FirstOrDefault();
				if (next != null)
					document.Selection = next;
			}
		}
	}
}
