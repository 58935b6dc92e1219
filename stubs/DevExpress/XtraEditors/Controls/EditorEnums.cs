// Stand-in for enumerations of DevExpress.XtraEditors.Controls (no registry serves DevExpress):
// editor button kinds, text editing styles, picture sizing and check states.
namespace DevExpress.XtraEditors.Controls
{
    public enum ButtonPredefines
    {
        Glyph,
        Combo,
        DropDown,
        Close,
        Delete,
        Search,
        Clear,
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
        Squeeze,
    }

    public enum StyleIndeterminate
    {
        Unchecked,
        Grayed,
    }

    public enum CheckBoxStyle
    {
        Default,
        SvgCheckBox1,
    }
}
