// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemComboBox (no registry serves
// DevExpress): the items a combo box editor offers.
using System;
using System.Collections.ObjectModel;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemComboBox : RepositoryItemButtonEdit
    {
        public event EventHandler BeforePopup;

        public ComboBoxItemCollection Items { get; } = new ComboBoxItemCollection();

        public bool ImmediatePopup { get; set; }

        internal void RaiseBeforePopup(object sender)
        {
            BeforePopup?.Invoke(sender, EventArgs.Empty);
        }
    }

    public class ComboBoxItemCollection : Collection<object>
    {
    }
}
