// Stand-in for DevExpress.XtraEditors.SpinEdit (no registry serves DevExpress): a number editor on
// a WinForms NumericUpDown whose EditValue is its value (bindable: EditValueChanged follows
// ValueChanged). A value outside MinValue..MaxValue is brought to the nearest limit.
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class SpinEdit : BaseEdit
    {
        private readonly NumericUpDown numeric;

        public SpinEdit()
            : this(new NumericUpDown())
        {
        }

        private SpinEdit(NumericUpDown numeric)
            : base(numeric)
        {
            this.numeric = numeric;
            Properties = new RepositoryItemSpinEdit(numeric);
            numeric.ValueChanged += (s, e) => OnEditValueChanged();
        }

        public override object EditValue
        {
            get => numeric.Value;
            set
            {
                var number = value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
                numeric.Value = Math.Min(numeric.Maximum, Math.Max(numeric.Minimum, number));
            }
        }

        public RepositoryItemSpinEdit Properties { get; }
    }
}
