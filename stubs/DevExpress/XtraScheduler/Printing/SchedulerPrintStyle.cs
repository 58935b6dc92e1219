// Stand-in for DevExpress.XtraScheduler.Printing print styles (no registry serves DevExpress):
// how a scheduler is printed: a page a day (daily), a week (weekly) or a month (monthly) from
// Start to End, with its fonts, page margins and, for days and weeks, the time of day printed.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;

namespace DevExpress.XtraScheduler.Printing
{
    public abstract class SchedulerPrintStyle
    {
        protected SchedulerPrintStyle(SchedulerPrintStyleKind kind)
        {
            Kind = kind;
        }

        public SchedulerPrintStyleKind Kind { get; }

        public string DisplayName => Kind.ToString();

        public Font HeadingsFont { get; set; } = SystemFonts.DefaultFont;

        public Font AppointmentFont { get; set; } = SystemFonts.DefaultFont;

        public PageSettings PageSettings { get; } = new PageSettings();

        public DateTime Start { get; set; } = DateTime.Today;

        public DateTime End { get; set; } = DateTime.Today;

        /// <summary>The view a page shows.</summary>
        internal abstract SchedulerViewType ViewType { get; }

        /// <summary>The first day of each page from Start to End.</summary>
        internal abstract IEnumerable<DateTime> PageStarts();
    }

    public class DailyPrintStyle : SchedulerPrintStyle
    {
        public DailyPrintStyle()
            : base(SchedulerPrintStyleKind.Daily)
        {
        }

        public WorkTimeInterval PrintTime { get; set; } = new WorkTimeInterval(TimeSpan.Zero, TimeSpan.FromDays(1));

        internal override SchedulerViewType ViewType => SchedulerViewType.Day;

        internal override IEnumerable<DateTime> PageStarts()
        {
            for (var day = Start.Date; day <= End.Date; day = day.AddDays(1))
            {
                yield return day;
            }
        }
    }

    public class WeeklyPrintStyle : SchedulerPrintStyle
    {
        public WeeklyPrintStyle()
            : base(SchedulerPrintStyleKind.Weekly)
        {
        }

        public WorkTimeInterval PrintTime { get; set; } = new WorkTimeInterval(TimeSpan.Zero, TimeSpan.FromDays(1));

        internal override SchedulerViewType ViewType => SchedulerViewType.WorkWeek;

        internal override IEnumerable<DateTime> PageStarts()
        {
            var monday = Start.Date.AddDays(-(((int)Start.DayOfWeek + 6) % 7));
            for (var week = monday; week <= End.Date; week = week.AddDays(7))
            {
                yield return week;
            }
        }
    }

    public class MonthlyPrintStyle : SchedulerPrintStyle
    {
        public MonthlyPrintStyle()
            : base(SchedulerPrintStyleKind.Monthly)
        {
        }

        internal override SchedulerViewType ViewType => SchedulerViewType.Month;

        internal override IEnumerable<DateTime> PageStarts()
        {
            for (var month = new DateTime(Start.Year, Start.Month, 1); month <= End.Date; month = month.AddMonths(1))
            {
                yield return month;
            }
        }
    }

    public class SchedulerPrintStyleCollection : IEnumerable<SchedulerPrintStyle>
    {
        /// <summary>
        /// Only the daily, weekly and monthly styles are created here, though the kind enum names
        /// more; the DevExpress collection also holds tri-fold, calendar details and memo styles by
        /// default.
        /// </summary>
        private readonly List<SchedulerPrintStyle> styles = new List<SchedulerPrintStyle> { new DailyPrintStyle(), new WeeklyPrintStyle(), new MonthlyPrintStyle() };

        public SchedulerPrintStyle this[SchedulerPrintStyleKind kind] => styles.FirstOrDefault(s => s.Kind == kind);

        public int Count => styles.Count;

        /// <summary>The style printed next (the first one unless chosen).</summary>
        public SchedulerPrintStyle Current { get; set; }

        public void DeleteStyle(SchedulerPrintStyle style)
        {
            styles.Remove(style);
            if (Current == style)
            {
                Current = null;
            }
        }

        public IEnumerator<SchedulerPrintStyle> GetEnumerator()
        {
            return styles.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public enum SchedulerPrintStyleKind
    {
        Default,
        Daily,
        Weekly,
        Monthly,
        TriFold,
        Calendar,
        Memo,
    }
}
