// Stand-in for DevExpress.XtraToolbox.ToolboxItem (no registry serves DevExpress): an entry of a
// toolbox: its caption and whether a separator goes before it.
namespace DevExpress.XtraToolbox
{
    public class ToolboxItem
    {
        public string Name { get; set; }

        public string Caption { get; set; }

        public bool BeginGroup { get; set; }
    }
}
