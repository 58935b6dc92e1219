// Stand-in for DevExpress.XtraEditors.CalcEdit (no registry serves DevExpress): a TextEdit for a
// number; EditValue is the decimal typed (null when the text is empty or no number).
using System.Globalization;

namespace DevExpress.XtraEditors
{
    public class CalcEdit : TextEdit
    {
        public new object EditValue
        {
            get => decimal.TryParse(Text, NumberStyles.Number, CultureInfo.CurrentCulture, out var value) ? (object)value : null;
            set => base.EditValue = value == null ? string.Empty : System.Convert.ToDecimal(value, CultureInfo.CurrentCulture).ToString(CultureInfo.CurrentCulture);
        }
    }
}
