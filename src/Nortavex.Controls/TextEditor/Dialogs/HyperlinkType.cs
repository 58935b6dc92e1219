/*
 * Hyperlink kinds, implicitly numbered URL 0, Email 1, Anchor 2, File 3.
 */
namespace Nortavex.Controls.TextEditor.Dialogs
{
    public enum HyperlinkType
    {
        URL,
        Email,
        Anchor,
        File
    }

}
