/*
 * Wraps the scheduler's time ruler format service so that the ruler labels use 24-hour patterns.
 * Formats not overridden here come from the wrapped service through the base class.
 */
using DevExpress.Utils;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Services;

namespace Nortavex.Controls.Calendar
{
    public class CustomTimeRulerFormatStringService : TimeRulerFormatStringServiceWrapper
    {
        public CustomTimeRulerFormatStringService(ITimeRulerFormatStringService service) : base(service) { }
        
        /// <summary>
        /// "HH" is the 24-hour pattern, so hours run 00 to 23 and a 13:30 mark reads "13:30".
        /// </summary>
        public override string GetHalfDayHourFormat(TimeRuler ruler)
        {
            return "HH:mm";
        }

        public override string GetHourFormat(TimeRuler ruler)
        {
            return "HH:mm";
        }

        public override string GetHourOnlyFormat(TimeRuler ruler)
        {
            return "HH";
        }

        public override string GetMinutesOnlyFormat(TimeRuler ruler)
        {
            return "mm";
        }

        public override string GetTimeDesignatorOnlyFormat(TimeRuler ruler)
        {
            return "mm";
        }
    }
}
