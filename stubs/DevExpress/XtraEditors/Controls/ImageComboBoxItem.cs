// Stand-in for DevExpress.XtraEditors.Controls.ImageComboBoxItem (no registry serves DevExpress):
// an item of an image combo box: value, description and image index.
namespace DevExpress.XtraEditors.Controls
{
    public class ImageComboBoxItem
    {
        public ImageComboBoxItem()
        {
        }

        public ImageComboBoxItem(string description, object value)
            : this(description, value, -1)
        {
        }

        public ImageComboBoxItem(string description, object value, int imageIndex)
        {
            Description = description;
            Value = value;
            ImageIndex = imageIndex;
        }

        public ImageComboBoxItem(object value, int imageIndex)
            : this(value?.ToString(), value, imageIndex)
        {
        }

        public string Description { get; set; }

        public object Value { get; set; }

        public int ImageIndex { get; set; } = -1;

        public override string ToString() => Description;
    }
}
