/*
 * Six explorer view styles, numbered 0 (Small) to 5 (Tiles).
 */
namespace Nortavex.Controls.CRM.Documents
{
    public enum WinExplorerViewStylesEnum : int
    {
        Small,
        Medium,
        Large,
        ExtraLarge,
        List,
        Tiles
    }
}
