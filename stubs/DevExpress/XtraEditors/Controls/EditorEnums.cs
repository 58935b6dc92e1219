// Stand-in for enumerations of DevExpress.XtraEditors.Controls (no registry serves DevExpress):
// editor button kinds, text editing styles, picture sizing and check states.
namespace DevExpress.XtraEditors.Controls
{
    public enum ButtonPredefines
    {
        Glyph,
        Ellipsis,
        Combo,
        DropDown,
        Close,
        Delete,
        Search,
        Clear,
        OK,
        Plus,
        Minus,
    }

    public enum TextEditStyles
    {
        Standard,
        DisableTextEditor,
        HideTextEditor,
    }

    public enum PictureSizeMode
    {
        Clip,
        Stretch,
        Zoom,
        Squeeze,
        StretchHorizontal,
    }

    public enum StyleIndeterminate
    {
        Unchecked,
        Checked,
        Grayed,
        Inactive,
    }

    public enum CheckBoxStyle
    {
        Default,
        Standard,
        SvgCheckBox1,
        Custom,
    }
}
