/*
 * Paints the scheduler's time cells and day headers from a set of time ranges that callers fill
 * through ClearTimeRange and AddTimeRange. The constructor attaches the two custom-draw handlers,
 * and Dispose detaches them. The set is sorted by start time, so for each cell the earliest
 * matching range wins and the latest one is blended in. Holiday ranges also rename day headers and
 * tint month cells.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using OblaTec.BW2Browser.Settings;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using Nortavex.Controls.Calendar.Helpers;
using Nortavex.Controls.DateNavigator;

namespace Nortavex.Controls.Calendar
{
    // The Nortavex namespace holds a TimeInterval of its own (times of day); this one is the
    // scheduler's.
    using TimeInterval = DevExpress.XtraScheduler.TimeInterval;

    public class TimeCellAndDayHeaderRenderer : IDisposable
    {
        /// <summary>
        /// Sorted by CallAppearanceInfo.CompareTo; a range whose start equals one already in the
        /// set is not added.
        /// </summary>
        private readonly SortedSet<CallAppearanceInfo> _callAppearanceInfos = new SortedSet<CallAppearanceInfo>();
        private readonly SchedulerControl _schedulerControl;
        private readonly CustomDateNavigator _dateNavigator;

        public TimeCellAndDayHeaderRenderer(SchedulerControl schedulerControl, CustomDateNavigator dateNavigator)
        {
            if (schedulerControl == null)
                throw new ArgumentNullException("schedulerControl");
            if (dateNavigator == null)
                throw new ArgumentNullException("dateNavigator");
            _schedulerControl = schedulerControl;
            _dateNavigator = dateNavigator;
            _schedulerControl.CustomDrawTimeCell += OnSchedulerControlCustomDrawTimeCell;
            _schedulerControl.CustomDrawDayHeader += OnSchedulerControlCustomDrawDayHeader;
        }

        public void ClearTimeRange()
        {
            _callAppearanceInfos.Clear();
        }

        public void AddTimeRange(CalendarControl.CellBackgroundInfo cellBackgroundInfo, Image image, CalendarIndication indication)
        {
            // TextColor is not set here, so it stays at default(Color).
            _callAppearanceInfos.Add(new CallAppearanceInfo {
                BgColor = cellBackgroundInfo.BGColor,
                BgImage = image,
                BorderColor = cellBackgroundInfo.BorderColor,
                TimeInterval = cellBackgroundInfo.FromDate == cellBackgroundInfo.ToDate && cellBackgroundInfo.FromDate.Hour == 0 && cellBackgroundInfo.FromDate.Minute == 0 ? new TimeInterval(cellBackgroundInfo.FromDate, cellBackgroundInfo.FromDate.AddDays(1)) : new TimeInterval(cellBackgroundInfo.FromDate, cellBackgroundInfo.ToDate),
                Indication = indication,
                Text = cellBackgroundInfo.Text
            });
        }

        public void Dispose()
        {
            _schedulerControl.CustomDrawTimeCell -= OnSchedulerControlCustomDrawTimeCell;
            _schedulerControl.CustomDrawDayHeader -= OnSchedulerControlCustomDrawDayHeader;
        }

        private void OnSchedulerControlCustomDrawDayHeader(object sender, CustomDrawObjectEventArgs e)
        {
            var header = e.ObjectInfo as SchedulerHeader;
            if (header != null)
            {
                // A holiday matches only when its interval equals the header interval exactly,
                // which is why whole-day ranges are widened in AddTimeRange.
                CallAppearanceInfo callAppearanceInfo = _callAppearanceInfos.Where(x => x.Indication == CalendarIndication.Holidays).FirstOrDefault(x => x.TimeInterval.Equals(header.Interval));
                if (callAppearanceInfo != null)
                {
                    // The caption becomes the holiday text followed by the date, for example "Name
                    // (short date)".
                    header.Caption = string.Format("{0} ({1})", callAppearanceInfo.Text, header.Interval.Start.Date.ToShortDateString());
                }
            }
        }

        private void OnSchedulerControlCustomDrawTimeCell(object sender, CustomDrawObjectEventArgs e)
        {
            var cell = (SchedulerViewCellBase)e.ObjectInfo;
            cell.SelectionAppearance.BackColor = ColorSettings.Instance.SelectedValue;
            cell.SelectionAppearance.BackColor2 = ColorSettings.Instance.SelectedValue;

            var monthCell = e.ObjectInfo as MonthSingleWeekCell;
            var sortedEventColor = ColorSettings.Instance.Sizer;

            if (monthCell != null)
            {
                // Days of the navigator's current month get the active color, and days of other
                // months get the inactive color.
                monthCell.Appearance.BackColor = _dateNavigator.DateTime.Month ==
                    monthCell.Date.Month ? ColorSettings.Instance.ColorActiveCells : ColorSettings.Instance.ColorInactiveCells;
                monthCell.Appearance.BorderColor = sortedEventColor;

                CallAppearanceInfo callAppearanceInfo = _callAppearanceInfos.Where(x => x.Indication == CalendarIndication.Holidays)
                    .FirstOrDefault(x => x.TimeInterval.Start.Date == monthCell.Date.Date);

                if (null != callAppearanceInfo)
                {
                    Color sourceColor = callAppearanceInfo.BgColor;
                    Color destColor = monthCell.Appearance.BackColor;
                    // The holiday color's alpha sets the weight: an alpha of 128 gives 128 / 255 ≈
                    // 0.5, which is an even mix with the cell color, and the result is opaque.
                    monthCell.Appearance.BackColor = SchedulerHelper.Blend(sourceColor, destColor, sourceColor.A / (double) 255);
                }
            }

            var timeCell = e.ObjectInfo as TimeCell;
            if (timeCell == null)
                return;
            timeCell.Appearance.BorderColor = Color.Transparent;
            timeCell.Appearance.BeginUpdate();
            // The default background is used when no range contains the cell.
            timeCell.Appearance.BackColor = ColorSettings.Instance.ColorInactiveCells;

            // Only ranges that contain the whole cell interval count; they come in order of start
            // time.
            var matchingAppearanceInfos = _callAppearanceInfos.Where(x => x.TimeInterval.Contains(timeCell.Interval)).ToList();

            if (matchingAppearanceInfos.Any())
            {
                // The border, back, fore and image of the earliest range win.
                sortedEventColor = matchingAppearanceInfos.First().BorderColor;
                timeCell.Appearance.BackColor = matchingAppearanceInfos.First().BgColor;
                timeCell.Appearance.ForeColor = matchingAppearanceInfos.First().TextColor;
                timeCell.Appearance.Image = matchingAppearanceInfos.First().BgImage;

                if (matchingAppearanceInfos.Count > 1)
                {
                    Color sourceColor = matchingAppearanceInfos.Last().BgColor;
                    Color destColor = timeCell.Appearance.BackColor;
                    // The first range's color is weighted by its own alpha: 255 keeps it
                    // unchanged, and 0 gives the last range's color.
                    timeCell.Appearance.BackColor = SchedulerHelper.Blend(destColor, sourceColor, destColor.A / (double)255);
                }
            }
            // When no range matched, the border stays at the Sizer color.
            timeCell.Appearance.BorderColor = sortedEventColor;
            timeCell.Appearance.EndUpdate();
        }
    }
}
