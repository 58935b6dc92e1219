// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit (no registry serves
// DevExpress): the range and number kind of a SpinEdit, applied to its NumericUpDown.
using System.Windows.Forms;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemSpinEdit : RepositoryItem
    {
        private const int FloatDecimalPlaces = 2;
        private readonly NumericUpDown owner;

        /// <summary>Settings not yet given to an editor: kept on an up-down of their own.</summary>
        public RepositoryItemSpinEdit()
            : this(new NumericUpDown())
        {
        }

        /// <summary>True: the editor may be emptied to a null value.</summary>
        public DevExpress.Utils.DefaultBoolean AllowNullInput { get; set; } = DevExpress.Utils.DefaultBoolean.Default;

        internal RepositoryItemSpinEdit(NumericUpDown owner)
        {
            this.owner = owner;
        }

        public decimal MinValue
        {
            get => owner.Minimum;
            set => owner.Minimum = value;
        }

        public decimal MaxValue
        {
            get => owner.Maximum;
            set => owner.Maximum = value;
        }

        /// <summary>False: whole numbers only.</summary>
        public bool IsFloatValue
        {
            get => owner.DecimalPlaces > 0;
            set => owner.DecimalPlaces = value ? FloatDecimalPlaces : 0;
        }
    }
}
