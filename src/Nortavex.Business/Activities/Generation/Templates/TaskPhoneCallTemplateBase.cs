/*
 * Holds the scheduling settings shared by task and phone call templates: base dates as strings,
 * day offsets, times of day and the reminder offset. InitFields fills them from the template
 * business item's properties after the base class has set its own fields.
 */
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Activities.Generation.Templates
{
    public abstract class TaskPhoneCallTemplateBase : ActivityTemplate
    {
        #region Properties
        public string DateStart { get; set; }
        public string DateEnd { get; set; }
        public TimeSpan TimeStart { get; set; }
        public TimeSpan TimeEnd { get; set; }
        public long StartDateDelayDays { get; set; }
        public long EndDateDelayDays { get; set; }
        public long ReminderOffset { get; set; }
        #endregion Properties

        protected override void InitFields(IDictionary<string, OblaTec.BW2Browser.Tools.Table> tables, BusinessItem bi)
        {
            base.InitFields(tables, bi);
            DateStart = bi.Properties["ActivityTemplate_DateStart_Base"].ValueAsString;
            StartDateDelayDays = bi.Properties["ActivityTemplate_DateStart_Offset"].ValueAsInt64;
            // Only the time of day is kept from the stored value; its date part is dropped, and
            // the same holds for the end time.
            TimeStart = bi.Properties["ActivityTemplate_DateStart_Time"].ValueAsDateTime.TimeOfDay;
            DateEnd = bi.Properties["ActivityTemplate_DateEnd_Base"].ValueAsString;
            EndDateDelayDays = bi.Properties["ActivityTemplate_DateEnd_Offset"].ValueAsInt64;
            TimeEnd = bi.Properties["ActivityTemplate_DateEnd_Time"].ValueAsDateTime.TimeOfDay;
            ReminderOffset = bi.Properties["ActivityTemplate_DateReminder_Offset"].ValueAsInt64;
        }
    }
}
