// Stand-in for DevExpress.XtraEditors.Mask.MaskProperties and MaskType (no registry serves
// DevExpress): the input mask of a text editor. The stand-in editors format their value with the
// mask when UseMaskAsDisplayFormat is set and do not restrict typing.
namespace DevExpress.XtraEditors.Mask
{
    public class MaskProperties
    {
        public string EditMask { get; set; } = string.Empty;

        public MaskType MaskType { get; set; }

        public bool UseMaskAsDisplayFormat { get; set; }
    }

    public enum MaskType
    {
        None,
        Numeric,
    }
}
