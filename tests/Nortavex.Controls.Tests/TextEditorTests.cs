/*
 * Drives a RichEditControl through the SQL highlighter, the bullet list command and the
 * intellisense service. The tests then read the document back to check colours, list membership
 * and replaced text.
 */
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using Nortavex.Controls.TextEditor.Services;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using OblaTec.BW2Browser.Forms;
using Xunit;

namespace Nortavex.Controls.Tests
{
	public class TextEditorTests
	{
		/// <summary>
		/// Finds every case-sensitive match and takes the first one, so the text must occur. It
		/// then opens and at once closes a character update on that range only to read its fore
		/// colour.
		/// </summary>
		private static Color? ColorOf(RichEditControl editor, string text)
		{
			var properties = editor.Document.BeginUpdateCharacters(editor.Document.FindAll(text, SearchOptions.MatchCase)[0]);
			editor.Document.EndUpdateCharacters(properties);
			return properties.ForeColor;
		}

		[Fact]
		public void Sql_highlighting_colours_upper_case_keywords_but_not_inside_strings()
		{
			using (var editor = new RichEditControl())
			{
				// The upper-case AND sits inside a string literal and the lower-case and sits
				// outside one, so each rule is tested on its own.
				editor.Text = "SELECT name FROM t WHERE x = 'a AND b' and y";

				new SyntaxTextEditorControl.SqlSyntaxHighlightService(editor).Execute();

				Assert.Equal(Color.Blue, ColorOf(editor, "SELECT"));
				Assert.Equal(Color.Red, ColorOf(editor, "'a AND b'"));
				// The lower-case and together with the following word must come out teal and not
				// blue, so only upper-case words are coloured as keywords.
				Assert.Equal(Color.Teal, ColorOf(editor, "and y"));
			}
		}

		[Fact]
		public void Bullet_command_puts_the_selected_paragraphs_in_one_list_and_takes_them_out_again()
		{
			using (var editor = new RichEditControl())
			{
				editor.Text = "first\r\nsecond\r\nthird";
				// The range runs from the start into the second paragraph but stops before the
				// third, so a partial selection still counts the second paragraph.
				editor.Document.Selection = editor.Document.CreateRange(0, 10);
				var bullets = new TextEditorBulletedNumberingListCommand(editor, TextEditorBulletedNumberingListCommand.ListType.Bullet);

				bullets.Execute();
				var paragraphs = editor.Document.Paragraphs;
				// After the first run both selected paragraphs share one list, its first level has
				// the bullet format, and the unselected third paragraph stays outside any list at
				// -1.
				Assert.Equal(paragraphs[0].ListIndex, paragraphs[1].ListIndex);
				Assert.Equal(NumberingFormat.Bullet, editor.Document.NumberingLists[paragraphs[0].ListIndex].Levels[0].NumberingFormat);
				Assert.Equal(-1, paragraphs[2].ListIndex);

				// A second run on the same selection takes the paragraphs out of the list again.
				bullets.Execute();
				Assert.Equal(-1, editor.Document.Paragraphs[0].ListIndex);
			}
		}

		/// <summary>
		/// Stands in for the text control. Only caret position, text reading and replacing with a
		/// suggestion touch the editor; the form is null and the display position is empty.
		/// </summary>
		private sealed class IntellisenseEditor : IIntellisenseTextControl
		{
			public readonly RichEditControl Editor = new RichEditControl();

			public Form GetForm() => null;
			public Point GetDisplayPosition() => Point.Empty;
			public int GetCaretPosition() => Editor.Document.CaretPosition.ToInt();
			public string GetText(int startPosition, int length) => Editor.Document.GetText(Editor.Document.CreateRange(startPosition, length));
			public void RaiseIntellisenseEvent(ControlEventArg arg) { }
			public void ReplaceText(int startPosition, int length, string text) { }
			public void ReplaceText(int startPosition, int length, IntellisenseSuggestion item) =>
				Editor.Document.Replace(Editor.Document.CreateRange(startPosition, length), item.DisplayText);
		}

		[Fact]
		public void Intellisense_accepted_with_return_replaces_the_word_and_keeps_the_next_line()
		{
			var control = new IntellisenseEditor();
			using (control.Editor)
			using (var service = new IntellisenseService(control, "#"))
			{
				// Return typed after "#ab" (token at 0) accepts the suggestion; the popup's
				// window cannot be shown here, so the token position is set directly.
				control.Editor.Text = "#ab\r\n\r\nfoo";
				// Puts the caret just past the line break that the Return produced.
				control.Editor.Document.CaretPosition = control.Editor.Document.CreatePosition(4);
				// Sets the private field to 0, where the "#" token begins.
				typeof(IntellisenseService).GetField("StartTokenPosition", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(service, 0);

				service.Accept(new IntellisenseSuggestion { Id = 1, DisplayText = "Link" });

				// The token and the empty line from the Return are both replaced by "Link", and
				// the line holding "foo" is kept.
				Assert.Equal("Link\r\nfoo", control.Editor.Text);
			}
		}
	}
}
