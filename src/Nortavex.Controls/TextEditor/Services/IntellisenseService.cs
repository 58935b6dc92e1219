/*
 * Provides an autocomplete popup for a text editor. A completion starts when the start token is
 * typed right after whitespace or at the start of the text. After each key, the service reads the
 * word typed since the token, asks the editor for suggestions through RaiseIntellisenseEvent, and
 * shows them in an owned borderless form. Choosing a suggestion by Return or click replaces the
 * token and word through ReplaceText, then hides the popup. StartTokenPosition links the calls:
 * OnKeyUp sets it when the token is detected, and GetUserInput and Accept read it.
 */
namespace Nortavex.Controls.TextEditor.Services
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;

    using OblaTec.BW2Browser.Forms;

    internal class IntellisenseService : IDisposable
    {
        /// <summary>
        /// Caps how much text GetUserInput reads from the token onward, so a longer word is cut at
        /// this many characters.
        /// </summary>
        private const int MaxUserInputLength = 100;

        private InactiveWindowsForm IntellisenseControl;

        private ListBox SuggestionList;

        private string StartToken { get; }

        /// <summary>
        /// Popup mode depends only on visibility, so Abort, which hides the form, is enough to
        /// leave the mode.
        /// </summary>
        private bool IsIntellisenseMode
        {
            get
            {
                return IntellisenseControl != null && IntellisenseControl.Visible;
            }
        }

        private IIntellisenseTextControl TextEditor { get; }
        /// <summary>
        /// -1 means no token was found at the last check.
        /// </summary>
        private int StartTokenPosition = -1;

        public IntellisenseService(IIntellisenseTextControl textEditor, string startToken)
        {
            this.TextEditor = textEditor;
            this.StartToken = startToken;
        }

        /// <summary>
        /// Called lazily from ShowIntelliSense. The form is owned by the editor's form and is
        /// topmost, so it floats above the editor.
        /// </summary>
        private void InitIntelliSense()
        {
            this.IntellisenseControl = new InactiveWindowsForm
                                           {
                                               ShowInTaskbar = false,
                                               StartPosition = FormStartPosition.Manual,
                                               Visible = false,
                                               TopMost = true,
                                               Owner = TextEditor.GetForm(),
                                               ControlBox = false,
                                               FormBorderStyle = FormBorderStyle.None
                                           };
            this.SuggestionList = new ListBox
                                      {
                                          IntegralHeight = false,
                                          Cursor = System.Windows.Forms.Cursors.Hand,
                                          Dock = DockStyle.Fill
                                      };
            this.SuggestionList.Click += SuggestionList_Click;
            this.IntellisenseControl.Controls.Add(this.SuggestionList);
        }

        /// <summary>
        /// In popup mode, each key refreshes or closes the list. Otherwise, each key checks whether
        /// the token was just typed to open the popup.
        /// </summary>
        public void OnKeyUp(System.Windows.Forms.KeyEventArgs e)
        {
            if (this.IsIntellisenseMode)
            {
                if (e.KeyCode == Keys.Escape)
                {
                    this.Abort();

                    return;
                }

                // Return accepts the highlighted suggestion. A suggestion with Id 0, or no
                // selection, is skipped inside SuggestionListElementSelected.
                if (e.KeyCode == Keys.Return)
                {
                    this.SuggestionListElementSelected(this.SuggestionList.SelectedItem);
                }

                var userInput = this.GetUserInput();
                // Null means the caret has left the word or the token was deleted, so the popup
                // closes.
                if (userInput == null)
                {
                    this.Abort();

                    return;
                }

                var eventArg = new TextEditorControl.GetIntellisenseSuggestionsEventArg { UserInput = userInput };
                this.TextEditor.RaiseIntellisenseEvent(eventArg);

                var values = eventArg.Suggestions.ToArray();

                this.ShowIntelliSense(values);
            }
            else
            {
                // Outside popup mode, the token position is recomputed on every key.
                this.StartTokenPosition = this.GetStartTokenPosition();

                if (this.StartTokenPosition < 0)
                {
                    return;
                }

                // The first request carries no UserInput, since nothing has been typed after the
                // token yet.
                var eventArg = new TextEditorControl.GetIntellisenseSuggestionsEventArg();
                this.TextEditor.RaiseIntellisenseEvent(eventArg);

                var values = eventArg.Suggestions.ToArray();

                this.ShowIntelliSense(values);
            }
        }

        private string GetUserInput()
        {
            var pos = this.TextEditor.GetCaretPosition();

            // A caret before the token, for instance after backspacing over it, ends the
            // completion.
            if (pos < this.StartTokenPosition)
            {
                return null;
            }

            var charArray = new List<char>();
            var text = this.TextEditor.GetText(this.StartTokenPosition, MaxUserInputLength);
            for (var i = 0; i < text.Length; i++)
            {
                var c = text[i];

                // char.IsWhiteSpace covers Unicode space, line and paragraph separators as well as
                // tabs and CR/LF, so a newline ends the word.
                var isSeparator = char.IsWhiteSpace(c);

                if (isSeparator)
                {
                    // A line break the caret has passed (Return typed after the word) stays part
                    // of the input, so Accept replaces it together with the word.
                    if (pos > this.StartTokenPosition + charArray.Count && text.Substring(i).StartsWith("\r\n"))
                    {
                        charArray.AddRange("\r\n");
                    }

                    break;
                }

                charArray.Add(c);
            }

            var s = new string(charArray.ToArray());

            // The token itself may have been edited away, in which case there is nothing to
            // complete.
            if (!s.StartsWith(this.StartToken))
            {
                return null;
            }

            // A caret past the end of the word means the user moved on, such as after typing a
            // space.
            if (pos > this.StartTokenPosition + s.Length)
            {
                return null;
            }

            var userInput = s.Substring(this.StartToken.Length);
            return userInput;
        }

        /// <summary>
        /// Returns the token's start index when the characters just before the caret are the token
        /// and are preceded by whitespace or the start of the text; otherwise it returns -1. For
        /// example, with token "@", text "abc @" and caret 5, it reads " @" from index 3 and
        /// returns 4.
        /// </summary>
        private int GetStartTokenPosition()
        {
            var caretPosition = this.TextEditor.GetCaretPosition();

            if (caretPosition < this.StartToken.Length)
            {
                return -1;
            }

            string s;

            // At the very start of the text there is no preceding character to check, so only the
            // token is read.
            if (caretPosition == this.StartToken.Length)
            {
                s = this.TextEditor.GetText(caretPosition - this.StartToken.Length, this.StartToken.Length);
            }
            else
            {
                s = this.TextEditor.GetText(caretPosition - this.StartToken.Length - 1, this.StartToken.Length + 1);

                // Requiring whitespace before the token stops "a@" from opening the popup.
                if (!char.IsWhiteSpace(s[0]))
                {
                    return -1;
                }
            }

            if (!s.EndsWith(this.StartToken))
            {
                return -1;
            }

            return caretPosition - this.StartToken.Length;
        }

        /// <summary>
        /// Creates the popup on first use, moves it to the editor's display position, and refills
        /// it.
        /// </summary>
        private void ShowIntelliSense(object[] values)
        {
            if (this.IntellisenseControl == null)
            {
                this.InitIntelliSense();
            }

            this.IntellisenseControl.Location = this.TextEditor.GetDisplayPosition();

            this.SuggestionList.Items.Clear();
            this.SuggestionList.Items.AddRange(values);
            // Index 0 does not exist in an empty list, so selection is skipped then.
            if (values.Length > 0)
            {
                this.SuggestionList.SelectedIndex = 0;
            }

            const int MaxHeight = 150;
            const int MaxWidth = 300;

            // The height is the item height times the number of items, capped at 150, plus 4. For
            // example, 5 items of 13 px give 69, 20 items give 154, and an empty list gives 4.
            this.IntellisenseControl.Size = new System.Drawing.Size(
                MaxWidth,
                Math.Min(MaxHeight, this.SuggestionList.ItemHeight * values.Length) + 4);

            this.IntellisenseControl.Show();
        }

        /// <summary>
        /// Replaces the token and typed word starting at StartTokenPosition with the chosen
        /// suggestion. When GetUserInput returns null, no text is replaced and the popup just
        /// closes.
        /// </summary>
        public virtual void Accept(IntellisenseSuggestion selectedItem)
        {
            var userInput = this.GetUserInput();

            // For "@ab" the length is 3. When the input ends with a newline, one is subtracted, so
            // "ab\r\n" gives 4 + 1 - 1 = 4.
            var length = userInput == null
                             ? 0
                             : userInput.EndsWith(Environment.NewLine)
                                 ? userInput.Length + this.StartToken.Length - 1
                                 : userInput.Length + this.StartToken.Length;
            
            if (userInput != null)
            {
                this.TextEditor.ReplaceText(this.StartTokenPosition, length, selectedItem);
            }

            this.Abort();
        }

        public void Abort()
        {
            // Nothing to hide when the popup was never created.
            if (this.IntellisenseControl != null)
            {
                this.IntellisenseControl.Visible = false;
            }
        }

        private void SuggestionList_Click(object sender, EventArgs e)
        {
            var source = sender as ListBox;
            if (source != null)
            {
                this.SuggestionListElementSelected(source.SelectedItem);
            }
        }

        private void SuggestionListElementSelected(object selectedItem)
        {
            var suggestion = selectedItem as IntellisenseSuggestion;
            // Suggestions with Id 0 are never accepted, so choosing one leaves the popup open.
            if (suggestion != null && suggestion.Id != 0)
            {
                this.Accept(suggestion);
            }
        }

        /// <summary>
        /// Unhooks the click handler before disposing and clears both fields, so a second Dispose
        /// does nothing and a later ShowIntelliSense rebuilds the popup.
        /// </summary>
        public void Dispose()
        {
            if (this.SuggestionList != null)
            {
                this.SuggestionList.Click -= this.SuggestionList_Click;
                this.SuggestionList.Dispose();
                this.SuggestionList = null;
            }
            if (this.IntellisenseControl != null)
            {
                this.IntellisenseControl.Dispose();
                this.IntellisenseControl = null;
            }
        }
    }
}
