/*
 * Reports hyperlink state and looks up a DocumentServer text style by element name.
 */
using DxTextStyle = Nortavex.DocumentServer.TextStyle;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    public interface ITextEditControl
    {
        bool IsHyperlinksActive { get; }

        DxTextStyle GetStyleValue(string element);
    }
}
