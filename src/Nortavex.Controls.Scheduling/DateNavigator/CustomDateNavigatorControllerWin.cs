using DevExpress.Utils;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Native;
using System;
using System.Globalization;

namespace Nortavex.Controls.DateNavigator
{
    // The Nortavex namespace holds a TimeInterval of its own (times of day); this one is the
    // scheduler's.
    using TimeInterval = DevExpress.XtraScheduler.TimeInterval;

    public class CustomDateNavigatorControllerWin : DateNavigatorControllerWin
    {
        public CustomDateNavigatorControllerWin(IDateNavigatorControllerOwner owner) : base(owner)
        {
        }

        public TimeInterval GetInterval()
        {
            return GetVisibleInterval();
        }


        /// <summary>
        /// Keeps the scheduler's current view instead of switching it to match the number of
        /// selected days.
        /// </summary>
        protected override SchedulerViewType CalculateNewViewType(DayIntervalCollection selectedDays)
        {

            return SchedulerControl.ActiveViewType;
        }

        /// <summary>
        /// In month view a selection from 10 to 12 March becomes 1 March plus 31 days, ending at
        /// midnight 1 April.
        /// </summary>
        protected override DayIntervalCollection CreateSelectedDaysCollection()
        {
            if (SchedulerControl.ActiveViewType != SchedulerViewType.Month)
            {
                return base.CreateSelectedDaysCollection();
            }

            // in month view the selection is replaced by the whole month of its start date

            DayIntervalCollection copyOfSelection = base.CreateSelectedDaysCollection();

            var monthStart = new DateTime(copyOfSelection.Start.Year, copyOfSelection.Start.Month, 1);
            // Uses the Gregorian calendar, like the DateTime constructor that builds the
            // start date.
            int numberOfDaysInMonth = DateTime.DaysInMonth(copyOfSelection.Start.Year, copyOfSelection.Start.Month);
            var wholeMonth = new TimeInterval(monthStart, TimeSpan.FromDays(numberOfDaysInMonth)) ;

            copyOfSelection.Clear();
            copyOfSelection.Add(wholeMonth);
            return copyOfSelection;

        }

    }
}
