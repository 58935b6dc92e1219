using System.Collections.Generic;

namespace Nortavex.Controls.TextEditor
{
    /// <summary>Represents a text editor word helper.</summary>
    public abstract class TextEditorWordHelper
    {
        /// <summary>
        /// Built once and shared by every helper instance; membership decides where a word starts
        /// and ends.
        /// </summary>
        private static List<char> m_WordSeparators;

        /// <summary>Initializes a new instance of the TextEditorWordHelper class.</summary>
        public TextEditorWordHelper()
        {
            // Only the first helper to be constructed fills the list; later instances reuse it.
            if (m_WordSeparators == null)
            {
                CreateWordSeparators();
            }
        }

        /// <summary>Creates a word separators.</summary>
        private void CreateWordSeparators()
        {
            // create static members that will be used by all control
            if (m_WordSeparators == null)
            {
                // The list holds whitespace, line breaks, common punctuation, brackets, quotes,
                // angle brackets and both slashes. A character not listed here counts as part of a
                // word.
                m_WordSeparators = new List<char>();
                m_WordSeparators.Add(' ');
                m_WordSeparators.Add('\t');
                m_WordSeparators.Add('\n');
                m_WordSeparators.Add('\r');
                m_WordSeparators.Add(',');
                m_WordSeparators.Add('.');
                m_WordSeparators.Add('-');
                m_WordSeparators.Add('(');
                m_WordSeparators.Add(')');
                m_WordSeparators.Add('{');
                m_WordSeparators.Add('}');
                m_WordSeparators.Add('[');
                m_WordSeparators.Add(']');
                m_WordSeparators.Add('"');
                m_WordSeparators.Add('\'');
                m_WordSeparators.Add('<');
                m_WordSeparators.Add('>');
                m_WordSeparators.Add(':');
                m_WordSeparators.Add(';');
                m_WordSeparators.Add('\\');
                m_WordSeparators.Add('/');
            }
        }

        /// <summary>Gets a character.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <returns>The character.</returns>
        protected abstract char GetCharacter(int position);

        /// <summary>Gets a word end index.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <param name="endPosition">Indicates the end position.</param>
        /// <returns>The word end index.</returns>
        protected int GetWordEndIndex(int position, int endPosition)
        {
            // Returns the index of the first separator at or after position, or endPosition + 1 if
            // none is found. The result is exclusive, so "ab cd" with position 0 and endPosition 4
            // gives 2.
            while ((position <= endPosition) && !m_WordSeparators.Contains(GetCharacter(position)))
            {
                position++;
            }

            return position;
        }

        /// <summary>Gets a word start index.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <returns>The word start index.</returns>
        protected int GetWordStartIndex(int position)
        {
            var wordStart = position;
            // Walks left while characters are not separators and keeps the last non-separator
            // index. If the character at position is itself a separator, the result is position
            // unchanged.
            while ((position >= 0) && !m_WordSeparators.Contains(GetCharacter(position)))
            {
                wordStart = position;
                position--;
            }

            // For "ab cd" with position 4, the walk stops at the space at index 2, so the result
            // is 3.
            return wordStart;
        }

        /// <summary>Gets a word from editor.</summary>
        /// <param name="start">Indicates the start.</param>
        /// <param name="end">Indicates the end.</param>
        /// <returns>The word from editor.</returns>
        protected abstract string GetWordFromEditor(int start, int end);

        /// <summary>Gets a word by position.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <returns>The word by position.</returns>
        public abstract TextEditorWord GetWordByPosition(int position);

        /// <summary>Gets a word.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <param name="textEnd">Indicates the text end.</param>
        /// <returns>The word.</returns>
        protected TextEditorWord GetWord(int position, int textEnd)
        {
            TextEditorWord word = null;
            try
            {
                var wordEnd = GetWordEndIndex(position, textEnd);
                var wordStart = GetWordStartIndex(position);

                // The end is exclusive, so a caret on a separator gives end == start and no word.
                // For "ab cd" with position 4, start 3 and end 5 give Length 2.
                if (wordEnd > wordStart)
                {
                    word = new TextEditorWord();
                    word.Start = wordStart;
                    word.Length = wordEnd - wordStart;
                    // Passes a length, not an end index; both overrides read the second argument
                    // as a length.
                    word.Word = GetWordFromEditor(word.Start, word.Length);
                }
            }
            catch
            {
            }

            return word;
        }
    }

    /// <summary>Represents a RTF word helper.</summary>
    public class RtfWordHelper : TextEditorWordHelper
    {
        private TextEditorControl m_Editor;

        /// <summary>Initializes a new instance of the RtfWordHelper class.</summary>
        /// <param name="editor">Indicates the editor.</param>
        public RtfWordHelper(TextEditorControl editor)
        {
            m_Editor = editor;
        }

        /// <summary>Gets a character.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <returns>The character.</returns>
        protected override char GetCharacter(int position)
        {
            // Reads one character through a document range. Empty text, for example past the
            // document end, is treated as a space, which stops word scanning there.
            var start = m_Editor.TextEditor.Document.CreateRange(position, 1);
            var character = m_Editor.TextEditor.Document.GetText(start);
            if (!string.IsNullOrEmpty(character))
            {
                return character[0];
            }
            return ' ';
        }

        /// <summary>Gets a word by position.</summary>
        /// <param name="position">Indicates the position.</param>
        /// <returns>The word by position.</returns>
        public override TextEditorWord GetWordByPosition(int position)
        {
            // The document's end position is passed as the inclusive scan limit; the read at that
            // index falls back to a space when it yields no text.
            var end = m_Editor.TextEditor.Document.Range.End.ToInt();
            return GetWord(position, end);
        }

        /// <summary>Gets a word from editor.</summary>
        /// <param name="start">Indicates the start.</param>
        /// <param name="length">Indicates the length.</param>
        /// <returns>The word from editor.</returns>
        protected override string GetWordFromEditor(int start, int length)
        {
            return m_Editor.TextEditor.Document.GetText(m_Editor.TextEditor.Document.CreateRange(start, length));
        }
    }

    /// <summary>Represents a memo word helper.</summary>
    public class MemoWordHelper : TextEditorWordHelper
    {
        private MemoTextEditorControl m_Editor;

        /// <summary>Initializes a new instance of the MemoWordHelper class.</summary>
        /// <param name="editor">Indicates the editor.</param>
        public MemoWordHelper(MemoTextEditorControl editor)
        {
            m_Editor = editor;
        }

        protected override char GetCharacter(int position)
        {
            var text = m_Editor.TextEditor.Text;
            // Positions at or past the text length read as a space, so the end scan stops even
            // though the limit passed is Text.Length.
            var character = (position + 1) <= text.Length ? text.Substring(position, 1) : "";
            if (!string.IsNullOrEmpty(character))
            {
                return character[0];
            }
            return ' ';
        }

        public override TextEditorWord GetWordByPosition(int position)
        {
            var length = m_Editor.TextEditor.Text.Length;
            // Text.Length is one past the last index; GetCharacter turns that index into a space,
            // so a word ending the text still gets the right length.
            return GetWord(position, length);
        }

        protected override string GetWordFromEditor(int start, int length)
        {
            return m_Editor.TextEditor.Text.Substring(start, length);
        }
    }
}
