// Stand-in for DevExpress.XtraEditors.ImageComboBoxEdit (no registry serves DevExpress): a combo
// box of image combo box items.
using System;
using System.Linq;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class ImageComboBoxEdit : ComboBoxEdit
    {
        public ImageComboBoxEdit()
            : base(new RepositoryItemImageComboBox())
        {
        }

        public new RepositoryItemImageComboBox Properties => (RepositoryItemImageComboBox)base.Properties;
    }
}
