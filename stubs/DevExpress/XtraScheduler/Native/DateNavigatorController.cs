// Stand-in for DevExpress.XtraScheduler.Native date navigator controllers (no registry serves
// DevExpress): turn the days chosen in a date navigator into the scheduler's start and view (one
// day: day view; up to seven: work week or full week; more: month), which derived controllers may
// decide otherwise.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraScheduler.Native
{
    public interface IDateNavigatorControllerOwner
    {
        SchedulerControl SchedulerControl { get; }

        /// <summary>The chosen days, midnight to midnight.</summary>
        TimeInterval SelectedDays { get; }

        /// <summary>The days the navigator shows.</summary>
        TimeInterval ShownDays { get; }
    }

    /// <summary>Whole days, in order.</summary>
    public class DayIntervalCollection : List<TimeInterval>
    {
        public DateTime Start => Count == 0 ? DateTime.MinValue : this.Min(i => i.Start);

        public DateTime End => Count == 0 ? DateTime.MinValue : this.Max(i => i.End);
    }

    public abstract class DateNavigatorControllerBase
    {
        protected DateNavigatorControllerBase(IDateNavigatorControllerOwner owner)
        {
            Owner = owner;
        }

        public IDateNavigatorControllerOwner Owner { get; }

        protected SchedulerControl SchedulerControl => Owner.SchedulerControl;

        /// <summary>Shows the chosen days in the scheduler.</summary>
        public void ApplySelection()
        {
            if (SchedulerControl == null)
            {
                return;
            }

            var days = CreateSelectedDaysCollection();
            SchedulerControl.ActiveViewType = CalculateNewViewType(days);
            SchedulerControl.SelectInterval(new TimeInterval(days.Start, days.End));
        }

        protected virtual DayIntervalCollection CreateSelectedDaysCollection()
        {
            var result = new DayIntervalCollection();
            for (var day = Owner.SelectedDays.Start; day < Owner.SelectedDays.End; day = day.AddDays(1))
            {
                result.Add(new TimeInterval(day, TimeSpan.FromDays(1)));
            }

            return result;
        }

        protected virtual SchedulerViewType CalculateNewViewType(DayIntervalCollection selectedDays)
        {
            var count = (selectedDays.End - selectedDays.Start).TotalDays;
            if (count <= 1)
            {
                return SchedulerViewType.Day;
            }

            if (count <= 7)
            {
                SchedulerControl.WorkWeekView.ShowFullWeek = count > 5;
                return SchedulerViewType.WorkWeek;
            }

            return SchedulerViewType.Month;
        }

        /// <summary>The days the navigator shows.</summary>
        protected TimeInterval GetVisibleInterval()
        {
            return Owner.ShownDays;
        }
    }

    public class DateNavigatorControllerWin : DateNavigatorControllerBase
    {
        public DateNavigatorControllerWin(IDateNavigatorControllerOwner owner)
            : base(owner)
        {
        }
    }
}
