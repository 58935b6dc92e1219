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
        Hidden,
    }

    public enum ContextItemPosition
    {
        Default,
        Near,
        Center,
        Far,
    }

    public enum ContextItemPanel
    {
        Top,
        Bottom,
        Left,
        Right,
        Center,
    }

    public enum AnchorAlignment
    {
        Default,
        Left,
        Top,
        Right,
        Bottom,
    }

    public enum ToolTipAnchor
    {
        Default,
        Object,
        Cursor,
    }

    public enum ImageContentAnimationType
    {
        None,
        Slide,
        Fade,
    }

    public enum GroupStyle
    {
        Inherited,
        Title,
        Light,
        Card,
    }
}
