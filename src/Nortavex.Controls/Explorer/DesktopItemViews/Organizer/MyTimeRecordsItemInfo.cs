/*
 * Holds one time record for the scheduler: its start and end, its description exposed as Text, and
 * a status that selects its drawing style.
 */
using System;
using DevExpress.XtraScheduler;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{

    public class MyTimeRecordsItemInfo : MyDeskItemInfo
    {
        public DateTime DateStart { get; set; }

        public DateTime DateEnd { get; set; }
        public string Description { get; set; }

        public string Text => Description;

        public TimeRecordStatus Status { get; set; }
    }
}
