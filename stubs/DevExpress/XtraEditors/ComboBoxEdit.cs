// Stand-in for DevExpress.XtraEditors.ComboBoxEdit (no registry serves DevExpress): a WinForms
// ComboBox filled from its Properties' items; EditValue is the selected item (or the text typed).
using System;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class ComboBoxEdit : ComboBox
    {
        public ComboBoxEdit()
            : this(new RepositoryItemComboBox())
        {
        }

        protected ComboBoxEdit(RepositoryItemComboBox properties)
        {
            Properties = properties;
        }

        public event EventHandler EditValueChanged;

        public RepositoryItemComboBox Properties { get; }

        public object EditValue
        {
            get => SelectedItem ?? (DropDownStyle == ComboBoxStyle.DropDownList ? null : Text);
            set
            {
                FillItems();
                if (value != null && Items.Contains(value))
                {
                    SelectedItem = value;
                }
                else
                {
                    // In this stub a value not among the items is dropped when the list is
                    // DropDownList (the text editor disabled or hidden, or read-only), and
                    // EditValue then reads null; DevExpress keeps such a value and shows it.
                    SelectedIndex = -1;
                    if (DropDownStyle != ComboBoxStyle.DropDownList)
                    {
                        Text = Convert.ToString(value);
                    }
                }
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            FillItems();
        }

        protected override void OnDropDown(EventArgs e)
        {
            Properties.RaiseBeforePopup(this);
            FillItems();
            base.OnDropDown(e);
        }

        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            base.OnSelectedIndexChanged(e);
            EditValueChanged?.Invoke(this, EventArgs.Empty);
            Properties.RaiseEditValueChanged(this);
        }

        /// <summary>Puts the Properties' items into the list, keeping the selection.</summary>
        private void FillItems()
        {
            DropDownStyle = Properties.TextEditStyle == TextEditStyles.Standard && !Properties.ReadOnly ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList;
            if (Items.Cast<object>().SequenceEqual(Properties.Items))
            {
                return;
            }

            var selected = SelectedItem;
            BeginUpdate();
            Items.Clear();
            Items.AddRange(Properties.Items.ToArray());
            EndUpdate();
            if (selected != null && Items.Contains(selected))
            {
                SelectedItem = selected;
            }
        }
    }
}
