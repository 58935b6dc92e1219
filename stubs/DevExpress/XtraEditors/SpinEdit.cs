// Stand-in for DevExpress.XtraEditors.SpinEdit (no registry serves DevExpress): a WinForms
// NumericUpDown whose EditValue is its value (bindable: EditValueChanged follows ValueChanged).
// A value outside MinValue..MaxValue is brought to the nearest limit.
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class SpinEdit : NumericUpDown
    {
        public SpinEdit()
        {
            Properties = new RepositoryItemSpinEdit(this);
        }

        public event EventHandler EditValueChanged;

        public object EditValue
        {
            get => Value;
            set
            {
                var number = value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
                Value = Math.Min(Maximum, Math.Max(Minimum, number));
            }
        }

        public RepositoryItemSpinEdit Properties { get; }

        protected override void OnValueChanged(EventArgs e)
        {
            base.OnValueChanged(e);
            EditValueChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
