// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox (no registry serves
// DevExpress): a combo box whose items pair a value with a description and an image; a value
// shows as its item's description.
using System;
using System.Linq;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemImageComboBox : RepositoryItemComboBox
    {
        public RepositoryItemImageComboBox()
        {
            Items = new ImageComboBoxItemCollection(base.Items);
        }

        public new ImageComboBoxItemCollection Items { get; }

        public object SmallImages { get; set; }

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            var item = Items.FirstOrDefault(i => Equals(i.Value, editValue) || (editValue != null && i.Value != null && Equals(Convert.ToString(i.Value), Convert.ToString(editValue))));
            return item != null ? item.Description : base.GetDisplayText(format, editValue);
        }
    }
}
