// Stand-in for DevExpress.XtraEditors.DateEdit (no registry serves DevExpress): a date editor on a
// WinForms DateTimePicker (with a check box when the value may be cleared); EditValue is the
// date, or null when cleared.
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class DateEdit : BaseEdit
    {
        private readonly DateTimePicker picker;
        private bool hasValue;
        private bool setting;

        public DateEdit()
            : this(new DateTimePicker { Format = DateTimePickerFormat.Short, ShowCheckBox = true, Checked = false })
        {
        }

        private DateEdit(DateTimePicker picker)
            : base(picker)
        {
            this.picker = picker;
            picker.ValueChanged += (s, e) =>
            {
                if (!setting)
                {
                    hasValue = picker.Checked;
                    OnEditValueChanged();
                }
            };
        }

        public RepositoryItemDateEdit Properties { get; } = new RepositoryItemDateEdit();

        public DateTime DateTime
        {
            get => picker.Value;
            set => EditValue = value;
        }

        public override object EditValue
        {
            get => hasValue ? (object)picker.Value : null;
            set
            {
                ApplyProperties();
                setting = true;
                try
                {
                    if (value == null || value == DBNull.Value)
                    {
                        hasValue = false;
                        // An unchecked DateTimePicker still shows its last date greyed, so a
                        // cleared value is not shown as empty text as in DevExpress.
                        picker.Checked = false;
                    }
                    else
                    {
                        var date = Convert.ToDateTime(value);
                        date = date < picker.MinDate ? picker.MinDate : date > picker.MaxDate ? picker.MaxDate : date;
                        hasValue = true;
                        picker.Checked = true;
                        picker.Value = date;
                    }
                }
                finally
                {
                    setting = false;
                }

                OnEditValueChanged();
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            ApplyProperties();
        }

        private void ApplyProperties()
        {
            picker.ShowCheckBox = Properties.ShowClear;
            if (!string.IsNullOrEmpty(Properties.EditMask))
            {
                picker.Format = DateTimePickerFormat.Custom;
                // In this stub an EditMask of G shows the short time, as "g" does; DevExpress,
                // following .NET, shows the long time for G.
                var pattern = Properties.EditMask == "G" ? "g" : Properties.EditMask;
                picker.CustomFormat = pattern.Length == 1
                    ? System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(pattern[0])[0]
                    : pattern;
            }

            if (Properties.MinValue > DateTimePicker.MinimumDateTime)
            {
                picker.MinDate = Properties.MinValue;
            }

            if (Properties.MaxValue < DateTimePicker.MaximumDateTime)
            {
                picker.MaxDate = Properties.MaxValue;
            }
        }
    }
}
