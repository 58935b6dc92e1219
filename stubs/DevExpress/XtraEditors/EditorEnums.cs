// Stand-in for enumerations of DevExpress.XtraEditors (no registry serves DevExpress): tile item
// placement and scaling, label sizing, image placement.
namespace DevExpress.XtraEditors
{
    public enum TileItemContentAlignment
    {
        Default,
        TopLeft,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
    }

    public enum TileItemImageScaleMode
    {
        Default,
        Squeeze,
    }

    public enum TileItemBorderVisibility
    {
        Auto,
        Never,
    }

    public enum LabelAutoSizeMode
    {
        Default,
        Horizontal,
        Vertical,
    }

    public enum ImageLocation
    {
        Default,
        TopLeft,
        MiddleCenter,
    }
}
