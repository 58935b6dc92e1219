// Stand-in for enumerations of DevExpress.Utils (no registry serves DevExpress): text trimming,
// element placement, context item positions, tooltip anchors and group styles.
namespace DevExpress.Utils
{
    public enum Trimming
    {
        Default,
        None,
        Character,
        Word,
        EllipsisCharacter,
        EllipsisWord,
        EllipsisPath,
    }

    public enum GroupElementLocation
    {
        Default,
        AfterText,
    }

    public enum ContextItemVisibility
    {
        Auto,
        Visible,
    }

    public enum ContextItemPosition
    {
        Default,
        Far,
    }

    public enum ContextItemPanel
    {
        Top,
        Bottom,
    }

    public enum AnchorAlignment
    {
        Default,
        Right,
    }

    public enum ToolTipAnchor
    {
        Default,
    }

    public enum ImageContentAnimationType
    {
        None,
        Slide,
    }

    public enum GroupStyle
    {
        Inherited,
        Card,
    }
}
