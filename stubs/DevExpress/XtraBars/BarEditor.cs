// Stand-in helper (no registry serves DevExpress): the WinForms editor that shows a bar edit
// item's value by its repository item: a drop-down list of a lookup's rows, a date picker, a
// number box or a text box. The editor and the item's EditValue follow each other.
using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars
{
    /// <summary>
    /// Builds a WinForms editor for a bar edit item's repository item; the editor writes its value
    /// to EditValue, and show copies EditValue back on handle creation and each EditValueChanged.
    /// </summary>
    internal static class BarEditor
    {
        public static Control Create(BarEditItem item)
        {
            Control editor;
            Action show;
            switch (item.Edit)
            {
                case RepositoryItemLookUpEdit lookUp:
                    var rows = (lookUp.DataSource is IListSource source ? source.GetList() : lookUp.DataSource as IEnumerable)?.Cast<object>().ToList() ?? new System.Collections.Generic.List<object>();
                    var combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = lookUp.DisplayMember, ValueMember = lookUp.ValueMember, DataSource = rows };
                    combo.SelectionChangeCommitted += (s, e) => item.EditValue = combo.SelectedValue;
                    show = () => combo.SelectedValue = item.EditValue ?? string.Empty;
                    editor = combo;
                    break;
                case RepositoryItemDateEdit dateEdit:
                    var picker = new DateTimePicker { Format = DateTimePickerFormat.Short };
                    if (dateEdit.MinValue > picker.MinDate)
                    {
                        picker.MinDate = dateEdit.MinValue;
                    }

                    if (dateEdit.MaxValue < picker.MaxDate)
                    {
                        picker.MaxDate = dateEdit.MaxValue;
                    }

                    picker.ValueChanged += (s, e) => item.EditValue = picker.Value;
                    show = () =>
                    {
                        if (item.EditValue is DateTime date && date >= picker.MinDate && date <= picker.MaxDate)
                        {
                            picker.Value = date;
                        }
                    };
                    editor = picker;
                    break;
                case RepositoryItemSpinEdit spinEdit:
                    // A MaxValue not above MinValue, such as both 0, leaves the upper bound open
                    // at decimal.MaxValue.
                    var number = new NumericUpDown { Minimum = spinEdit.MinValue, Maximum = spinEdit.MaxValue > spinEdit.MinValue ? spinEdit.MaxValue : decimal.MaxValue, DecimalPlaces = spinEdit.IsFloatValue ? 2 : 0 };
                    number.ValueChanged += (s, e) => item.EditValue = spinEdit.IsFloatValue ? (object)number.Value : (int)number.Value;
                    show = () =>
                    {
                        if (item.EditValue != null)
                        {
                            // Clamped, as NumericUpDown throws for a value outside Minimum and
                            // Maximum.
                            number.Value = Math.Max(number.Minimum, Math.Min(number.Maximum, Convert.ToDecimal(item.EditValue)));
                        }
                    };
                    editor = number;
                    break;
                default:
                    var text = new TextBox();
                    text.TextChanged += (s, e) => item.EditValue = text.Text;
                    show = () => text.Text = Convert.ToString(item.EditValue);
                    editor = text;
                    break;
            }

            editor.Width = item.EditWidth > 0 ? item.EditWidth : 120;
            EventHandler changed = (s, e) =>
            {
                if (!editor.IsDisposed)
                {
                    show();
                }
            };
            item.EditValueChanged += changed;
            editor.Disposed += (s, e) => item.EditValueChanged -= changed;
            editor.HandleCreated += (s, e) => show();
            return editor;
        }
    }
}
