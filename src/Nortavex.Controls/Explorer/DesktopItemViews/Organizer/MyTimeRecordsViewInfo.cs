/*
 * Configuration object for a time-records widget: captions, filter icon, per-status styles, and
 * the callbacks for fetching records by date range, creating or placing a call, and opening or
 * acting on a record.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class MyTimeRecordsViewInfo : DesktopItemViewInfo
    {
        public MyTimeRecordsViewInfo()
        { }

        public MyTimeRecordsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem)
        { 
        }

        public string SubjectCaption { get; set; }
        public string StartCaption { get; set; }
        public string PhoneNumberCaption { get; set; }
        public IDictionary<DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }
        /// <summary>
        /// Called with the interactive context and a date range, returning the records for that
        /// range.
        /// </summary>
        public Func<IInteractive, DateRangeFilter, Task<ICollection<MyTimeRecordsItemInfo>>> GetItemsFunc { get; set; }
        public CaptionInfo CreateCallCaption { get; set; }
        public Func<IInteractive, Task> CreateCallAction { get; set; }
        public Func<IInteractive, Task> DoCallAction { get; set; }
        /// <summary>
        /// Each key supplies the text and image for one per-record action, and its value runs that
        /// action for the chosen record.
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MyTimeRecordsItemInfo, Task>> ItemActions { get; set; }
        public Func<IInteractive, MyTimeRecordsItemInfo, Task> OpenItemAction { get; set; }
        public Image FilterIcon { get; set; }
        public StyleInfo DoneStyle { get; set; }
        public StyleInfo ScheduledStyle { get; set; }
        public StyleInfo PausedStyle { get; set; }

        /// <summary>
        /// Returns time periods grouped by reason type.
        /// </summary>
        public Func<Task<IDictionary<TimeReasonType, ICollection<TimePeriodInfo>>>> GetTimePeriodsFunc { get; set; }
    }
}
