// Stand-in for DevExpress.XtraLayout's focus options (no registry serves DevExpress). The
// stand-in keeps the controls' own TabIndex order, so the option is kept for the caller only.
namespace DevExpress.XtraLayout
{
    public class OptionsFocus
    {
        public bool EnableAutoTabOrder { get; set; } = true;

        public bool AllowFocusTabbedGroups { get; set; } = true;
    }
}
