// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemDateEdit (no registry serves
// DevExpress): the range and format of a date editor.
using System;
using DevExpress.Utils;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemDateEdit : RepositoryItemButtonEdit
    {
        public DefaultBoolean CalendarTimeEditing { get; set; } = DefaultBoolean.Default;

        public bool ShowClear { get; set; } = true;

        /// <summary>The drop-down calendar shows a Today button.</summary>
        public bool ShowToday { get; set; } = true;

        /// <summary>Kept only: the drop-down is a WinForms MonthCalendar in every case.</summary>
        public CalendarView CalendarView { get; set; }

        public DateTime MinValue { get; set; } = DateTime.MinValue;

        public DateTime MaxValue { get; set; } = DateTime.MaxValue;

        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue is DateTime date && Mask.UseMaskAsDisplayFormat && !string.IsNullOrEmpty(EditMask))
            {
                return date.ToString(EditMask);
            }

            return base.GetDisplayText(format, editValue);
        }
    }

    public enum CalendarView
    {
        Default,
        Vista,
    }
}
