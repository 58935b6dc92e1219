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

        /// <summary>The zoom in percent when SizeMode is Clip (100: actual size).</summary>
        public double ZoomPercent { get; set; } = 100;

        public bool ShowScrollBars { get; set; }

        public bool AllowScrollViaMouseDrag { get; set; }

        public override string GetDisplayText(FormatInfo format, object editValue) => string.Empty;
    }
}
