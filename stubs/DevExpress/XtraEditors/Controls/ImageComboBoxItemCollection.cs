// Stand-in for DevExpress.XtraEditors.Controls.ImageComboBoxItemCollection (no registry serves
// DevExpress): the items of an image combo box, kept in the combo box's item list.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.Controls
{
    /// <summary>
    /// Wraps a combo box item list; Count and the indexer cover all its items, but enumeration
    /// skips non-ImageComboBoxItem entries.
    /// </summary>
    public class ImageComboBoxItemCollection : IEnumerable<ImageComboBoxItem>
    {
        private readonly ComboBoxItemCollection items;

        internal ImageComboBoxItemCollection(ComboBoxItemCollection items)
        {
            this.items = items;
        }

        public int Count => items.Count;

        public ImageComboBoxItem this[int index] => (ImageComboBoxItem)items[index];

        public void Add(ImageComboBoxItem item) => items.Add(item);

        public ImageComboBoxItem Add(string description, object value, int imageIndex)
        {
            var item = new ImageComboBoxItem(description, value, imageIndex);
            items.Add(item);
            return item;
        }

        public bool Remove(ImageComboBoxItem item) => items.Remove(item);

        public void Clear() => items.Clear();

        public IEnumerator<ImageComboBoxItem> GetEnumerator() => items.OfType<ImageComboBoxItem>().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
