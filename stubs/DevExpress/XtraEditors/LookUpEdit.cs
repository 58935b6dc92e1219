// Stand-in for DevExpress.XtraEditors.LookUpEdit (no registry serves DevExpress): a WinForms
// ComboBox bound to its Properties' DataSource (DisplayMember shown, ValueMember as the value);
// EditValue is the selected row's ValueMember field.
using System;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    /// <summary>
    /// Derives from the WinForms ComboBox, unlike DevExpress, whose LookUpEdit is a popup text
    /// editor.
    /// </summary>
    public class LookUpEdit : ComboBox
    {
        private object pendingValue;

        public LookUpEdit()
        {
            DropDownStyle = ComboBoxStyle.DropDownList;
        }

        public event EventHandler EditValueChanged;
        public event ChangingEventHandler EditValueChanging;

        public RepositoryItemLookUpEdit Properties { get; } = new RepositoryItemLookUpEdit();

        public bool PopupShowing => DroppedDown;

        /// <summary>NoBorder draws the list flat.</summary>
        public BorderStyles BorderStyle
        {
            get => FlatStyle == FlatStyle.Flat ? BorderStyles.NoBorder : BorderStyles.Default;
            set => FlatStyle = value == BorderStyles.NoBorder ? FlatStyle.Flat : FlatStyle.Standard;
        }

        public object EditValue
        {
            get => SelectedIndex < 0 ? pendingValue : SelectedValue;
            set
            {
                Bind();
                pendingValue = value;
                if (DataSource != null)
                {
                    SelectedValue = value ?? DBNull.Value;
                    if (value == null)
                    {
                        SelectedIndex = -1;
                    }
                }
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            Bind();
        }

        /// <summary>
        /// The Cancel flag of the EditValueChanging args is never read here, so a handler cannot
        /// undo the committed selection as it can in DevExpress.
        /// </summary>
        protected override void OnSelectionChangeCommitted(EventArgs e)
        {
            var args = new ChangingEventArgs(pendingValue, SelectedValue);
            EditValueChanging?.Invoke(this, args);
            base.OnSelectionChangeCommitted(e);
        }

        protected override void OnSelectedValueChanged(EventArgs e)
        {
            base.OnSelectedValueChanged(e);
            if (SelectedIndex >= 0)
            {
                pendingValue = SelectedValue;
            }

            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Binds the list to the Properties' data source once it is set.</summary>
        protected void Bind()
        {
            if (Properties.DataSource == null || ReferenceEquals(DataSource, Properties.DataSource))
            {
                return;
            }

            DisplayMember = Properties.DisplayMember;
            ValueMember = Properties.ValueMember;
            DataSource = Properties.DataSource;
            if (pendingValue != null)
            {
                SelectedValue = pendingValue;
            }
        }
    }
}
