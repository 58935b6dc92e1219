// Stand-in for enumerations of DevExpress.XtraEditors (no registry serves DevExpress): tile item
// placement and scaling, label sizing, image placement.
namespace DevExpress.XtraEditors
{
    public enum TileItemContentAlignment
    {
        Default,
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight,
        Manual,
    }

    public enum TileItemImageScaleMode
    {
        Default,
        Stretch,
        Squeeze,
    }

    public enum TileItemBorderVisibility
    {
        Auto,
        Always,
        Never,
    }

    public enum LabelAutoSizeMode
    {
        Default,
        None,
        Horizontal,
        Vertical,
    }

    public enum ImageLocation
    {
        Default,
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight,
    }
}
