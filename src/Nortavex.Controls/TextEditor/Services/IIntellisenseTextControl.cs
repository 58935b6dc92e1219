/*
 * Text control surface used for intellisense. It reports its form, display position, caret
 * position and text slices, and it raises intellisense events. It replaces a start and length
 * range with either plain text or a suggestion.
 */
using System.Windows.Forms;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls.TextEditor.Services
{
    public interface IIntellisenseTextControl
    {
        Form GetForm();

        System.Drawing.Point GetDisplayPosition();

        int GetCaretPosition();

        string GetText(int startPosition, int length);

        void RaiseIntellisenseEvent(ControlEventArg arg);

        void ReplaceText(int startPosition, int length, string text);

        void ReplaceText(int startPosition, int length, IntellisenseSuggestion item);
    }
}
