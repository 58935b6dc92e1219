/*
 * A business item for one attendance period of one employee, with typed wrappers over named
 * properties. Validation truncates both dates to whole minutes, and every date change recomputes
 * the hours quantity. The save hook checks the order of the dates, rejects a zero length and
 * allows one open period per employee. It also rejects overlap with other closed periods, then
 * writes the quantity again. Server-event hooks add the employee ID and a finished flag to the
 * event data. A period is open while DateEnd equals DateTime.MinValue.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using OblaTec.BW2Browser.Tools;
using Microsoft.VisualBasic;

namespace Nortavex.Business.ERP.Services
{
    public class EmployeeAttendanceTime: BusinessItem
    {
        private const string DateStartPropertyName = "EmployeeAttendanceTime_DateStart";
        private const string DateEndPropertyName = "EmployeeAttendanceTime_DateEnd";
        private const string QuantityPropertyName = "EmployeeAttendanceTime_Quantity";
        private const string EmployeePropertyName = "EmployeeAttendanceTime_Personnel_ID";

        public DateTime DateStart
        {
            get => Properties[DateStartPropertyName].ValueAsDateTime;
            set => Properties[DateStartPropertyName].Value = value;
        }
        public DateTime DateEnd
        {
            get => Properties[DateEndPropertyName].ValueAsDateTime;
            set => Properties[DateEndPropertyName].Value = value;
        }
        /// <summary>
        /// Read-only from outside; only this class writes it, in OnPropertyChanged and
        /// OnBeforeSave.
        /// </summary>
        public decimal Quantity => Properties[QuantityPropertyName].ValueAsDecimal;
        public long EmployeeId
        {
            get => Properties[EmployeePropertyName].ValueAsInt64;
            set => Properties[EmployeePropertyName].Value = value;
        }

        protected override void OnCreate()
        {
            base.OnCreate();
            // Only a new item (ID 0) in an interactive, non-API session defaults to the current
            // user; other callers must set EmployeeId themselves.
            if (Application.Interactive && !Portal.User.IsAPIUser && ID == 0)
            {
                EmployeeId = Portal.User.ID;
            }
        }

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);
            switch (sender.Name)
            {
                case DateStartPropertyName:
                    // Replacing NewValue means the truncated value is the one stored, e.g.
                    // 08:15:47 is stored as 08:15:00.
                    NewValue = StripSeconds((DateTime)NewValue);
                    break;
                case DateEndPropertyName:
                    NewValue = StripSeconds((DateTime)NewValue);
                    break;
            }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            switch (sender.Name)
            {
                case DateStartPropertyName:
                case DateEndPropertyName:
                    // Recomputing on each date change keeps Quantity at 0 while DateEnd is unset,
                    // and makes it the rounded duration once DateEnd is set.
                    Properties[QuantityPropertyName].Value = GetQuantity();
                    break;
            }
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);
            // These checks apply only to closed periods. Since both dates are minute-truncated, a
            // closed period must last at least one minute.
            if (DateEnd != DateTime.MinValue)
            {
                if (DateEnd < DateStart)
                {
                    Cancel = true;
                    throw new BW2CancelledException("Start date is greater than end date");
                }

                if (DateEnd == DateStart)
                {
                    Cancel = true;
                    throw new BW2CancelledException("Zero duration");
                }
            }

            if (DateEnd == DateTime.MinValue)
            {
                // If we try to save an open attendance time, check if the employee already has an open one.
                var table = GetTable(
                    $@"SELECT EmployeeAttendanceTime_DateStart
FROM terpEmployeeAttendanceTimes
WHERE EmployeeAttendanceTime_Personnel_ID = {this.EmployeeId}
AND EmployeeAttendanceTime_DateEnd IS NULL
AND EmployeeAttendanceTime_ID <> {this.ID}");
                // Excluding this.ID lets an already saved open record be saved again without
                // matching itself; a new record has ID 0.
                if (table.RowCount > 0)
                {
                    Cancel = true;
                    throw new BW2CancelledException(
                        $"Found [{table.RowCount}] open attendance time records for employee {Portal.Cache.GetItemTextShort(this.EmployeeId)}. First at [{(DateTime)table.GetValue(0, 0)}]");
                }
            }
            else
            {
                // Check if the new time does not overlap another attendance time
                var table = GetTable(
                    $@"SELECT EmployeeAttendanceTime_DateStart, EmployeeAttendanceTime_DateEnd
FROM terpEmployeeAttendanceTimes
WHERE EmployeeAttendanceTime_Personnel_ID = {this.EmployeeId}
AND EmployeeAttendanceTime_DateEnd > {BusinessProperty.GetTimeStamp(this.DateStart, DateFormat.GeneralDate)}
AND EmployeeAttendanceTime_DateStart < {BusinessProperty.GetTimeStamp(this.DateEnd, DateFormat.GeneralDate)}
AND EmployeeAttendanceTime_ID <> {this.ID}");
                // The overlap query finds periods ending after this start and starting before this
                // end. A period of 09:00–10:00 conflicts with 09:30–11:00 but not with
                // 10:00–11:00. Open records have a null end date, and under SQL null rules they
                // never match here.
                if (table.RowCount > 0)
                {
                    Cancel = true;
                    throw new BW2CancelledException(
                        $"Found [{table.RowCount}] conflicting attendance time records for employee {Portal.Cache.GetItemTextShort(this.EmployeeId)}. First at [{(DateTime)table.GetValue(0, 0)}]");
                }
            }

            // Recomputed from the final dates, so the stored quantity matches the dates that
            // passed the checks; it is 0 for an open period.
            Properties[QuantityPropertyName].Value = GetQuantity();
        }

        private DateTime StripSeconds(DateTime dt)
        {
            return new DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0);
        }

        /// <summary>
        /// Example: 08:00 to 10:20 is 2.333… hours, which rounds to 2.33. The result is 0 if either
        /// date is unset or the end is not after the start.
        /// </summary>
        private decimal GetQuantity()
        {
            if (DateStart == DateTime.MinValue || DateEnd == DateTime.MinValue)
                return 0;
            if (DateStart >= DateEnd)
                return 0;
            return Math.Round(Convert.ToDecimal((DateEnd - DateStart).TotalHours), 2);
        }

        protected override void OnPostServerEvent(PostServerEventStructure se, ref bool cancel)
        {
            if (se.EventType == ServerEventEnum.UpdateEvent ||
                se.EventType == ServerEventEnum.UpdateEvent)
            {
                // The finished flag is "1" only when a positive quantity exists, that is, when the
                // period is closed with a real duration.
                se.DataDictionary.Add(EmployeePropertyName, EmployeeId.ToString());
                se.DataDictionary.Add("EmployeeAttendanceTime_Finished", GetQuantity() > 0 ? "1" : "0");
            }
        }

        public static void OnPostServerDeleteEvent(PostServerEventStructure se)
        {
            var query =
                $@"SELECT EmployeeAttendanceTime_Personnel_ID, EmployeeAttendanceTime_DateEnd 
FROM terpEmployeeAttendanceTimes 
WHERE EmployeeAttendanceTime_ID = {se.Item_ID}";

            // Reads the record from the database by the event's item ID. Nothing is added unless
            // exactly one row comes back.
            var executor = se.Dbs.Portal.GetTableNoCacheUpdate(query);
            if (executor == null || executor.RowCount != 1)
                return;

            var dateEndPropertyValue = executor.GetValueAsDateTime(0, DateEndPropertyName);
            if (dateEndPropertyValue != DateTime.MinValue)
            {
                // attendance time was correctly stopped
                return;
            }

            var employeeId = executor.GetValueAsInt64(0, EmployeePropertyName);
            // Reached only for an open record that is being deleted; it is reported as finished
            // together with its employee.
            se.DataDictionary.Add("EmployeeAttendanceTime_Finished", "1");
            se.DataDictionary.Add(EmployeePropertyName, employeeId.ToString());
            ReflectionInfo.InvokeBaseClass();
        }
    }
}
