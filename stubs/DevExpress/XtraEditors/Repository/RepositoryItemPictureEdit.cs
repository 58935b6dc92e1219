// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit (no registry serves
// DevExpress): how a picture editor sizes its image.
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemPictureEdit : RepositoryItem
    {
        public PictureSizeMode SizeMode { get; set; }

        public Padding Padding { get; set; }

        public InterpolationMode PictureInterpolationMode { get; set; }

        public bool ShowMenu { get; set; } = true;

        public override string GetDisplayText(FormatInfo format, object editValue) => string.Empty;
    }
}
