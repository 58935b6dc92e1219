// Stand-in for DevExpress.XtraEditors.SimpleButtonImageOptions (no registry serves DevExpress):
// the image a SimpleButton shows before its text.
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraEditors
{
    public class SimpleButtonImageOptions
    {
        public ImageLocation Location { get; set; }

        private readonly Button owner;

        internal SimpleButtonImageOptions(Button owner)
        {
            this.owner = owner;
        }

        public Image Image
        {
            get => owner.Image;
            set
            {
                owner.Image = value;
                owner.TextImageRelation = TextImageRelation.ImageBeforeText;
            }
        }

        /// <summary>A gallery image name; the gallery is not held here (see DxImageUri).</summary>
        public DxImageUri ImageUri { get; set; }
    }
}
