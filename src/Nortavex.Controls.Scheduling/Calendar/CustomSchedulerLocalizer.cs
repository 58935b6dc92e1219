/*
 * Overrides only the day-header caption formats of the compressed week view with fixed date
 * patterns; every other string id falls through to the base localizer.
 */
using DevExpress.XtraScheduler.Localization;

namespace Nortavex.Controls.Calendar
{
    internal class CustomSchedulerLocalizer : SchedulerLocalizer
    {
        public override string GetLocalizedString(SchedulerStringId id)
        {
            if (id == DevExpress.XtraScheduler.Localization.SchedulerStringId.CaptionForEachDayHeaderInCompressedWeek)
                return "dddd, d. MMMM\r\nddd, d. MMMM\r\nddd d.\r\nM/d\r\ndd";
            return base.GetLocalizedString(id);
        }
    }
}
