// Stand-in for DevExpress.XtraEditors.PictureEdit (no registry serves DevExpress): a WinForms
// PictureBox; EditValue is its image (an Image, or the bytes of one).
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class PictureEdit : PictureBox
    {
        public RepositoryItemPictureEdit Properties { get; } = new RepositoryItemPictureEdit();

        public object EditValue
        {
            get => Image;
            set
            {
                Image = value is byte[] bytes && bytes.Length > 0 ? Image.FromStream(new MemoryStream(bytes)) : value as Image;
            }
        }

        protected override void OnPaint(PaintEventArgs pe)
        {
            SizeMode = Properties.SizeMode == PictureSizeMode.Stretch ? PictureBoxSizeMode.StretchImage
                : Properties.SizeMode == PictureSizeMode.Clip ? PictureBoxSizeMode.Normal : PictureBoxSizeMode.Zoom;
            base.OnPaint(pe);
        }
    }
}
