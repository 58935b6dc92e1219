/*
 * Starts, stops and reports an attendance timer for the current user, stored as attendance-time
 * business items. Each public method first calls GetLastAttendanceInfo. That method reads the
 * user's personnel row, left-joined to any attendance record with no end date, and sorts the user
 * into disabled, stopped or running. Starting creates a record with only a start time. Stopping
 * opens the running record for write and sets its end time, then deletes it instead of saving when
 * its computed quantity is zero.
 */
using System;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using static Nortavex.Business.Constants.CustomerServices.Objects;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.ERP.Services
{
    public class EmployeeAttendanceService : IEmployeeAttendanceService
    {
        private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

        private readonly Portal Portal;

        /// <summary>
        /// Id and Start are filled only when State is AttendanceTimerRunning; in other states they
        /// keep their defaults of 0 and DateTime.MinValue.
        /// </summary>
        class LastAttendanceInfo
        {
            public EmployeeAttendanceTimeState State;
            public long Id;
            public DateTime Start;
        }

        public EmployeeAttendanceService(Portal Portal)
        {
            this.Portal = Portal;
        }

        public DateTime? GetAttendanceStartTime()
        {
            var attendanceInfo = GetLastAttendanceInfo();
            // Both the disabled and the stopped state give null here;
            // GetEmployeeAttendanceTimeState is the call that tells them apart.
            if (attendanceInfo.State != EmployeeAttendanceTimeState.AttendanceTimerRunning)
                return null;

            return attendanceInfo.Start;
        }

        public bool StopAttendanceTime()
        {
            var attendanceInfo = GetLastAttendanceInfo();

            if (attendanceInfo.State != EmployeeAttendanceTimeState.AttendanceTimerRunning)
            {
                if (attendanceInfo.State == EmployeeAttendanceTimeState.Disabled)
                    throw new InvalidOperationException("Attendance sevice is disabled");

                throw new InvalidOperationException("Attendance timer is not running");
            }

            var item = Portal.OpenItem(attendanceInfo.Id, Constants.CustomerServices.Objects.EmployeeAttendanceTime.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                var attendanceTime = (EmployeeAttendanceTime)item;

                // If the opened record already has an end date, it is no longer running, and the
                // stop is refused.
                if (attendanceTime.DateEnd != DateTime.MinValue)
                    throw new InvalidOperationException();

                attendanceTime.DateEnd = DateTime.Now;

                // EmployeeAttendanceTime recomputes Quantity when DateEnd changes and truncates
                // both dates to the minute. A stop in the same minute as the start therefore gives
                // 0 and deletes the record, where saving would hit the zero-duration check.
                if (attendanceTime.Quantity == 0)
                    attendanceTime.Delete();
                else
                    attendanceTime.SaveAndClose();
            }
            finally
            {
                // This also runs after Delete, after SaveAndClose and after an exception, so the
                // item opened for write is released on every path.
                BusinessItem.CloseItemIfOpen(item);
            }

            // Every path that does not throw reaches this line, so failures show up only as
            // exceptions.
            return true;
        }

        public void StartAttendanceTime()
        {
            var attendanceInfo = GetLastAttendanceInfo();

            if (attendanceInfo.State != EmployeeAttendanceTimeState.AttendanceTimerStopped)
            {
                if (attendanceInfo.State == EmployeeAttendanceTimeState.Disabled)
                    throw new InvalidOperationException("Attendance sevice is disabled");

                throw new InvalidOperationException("Attendance timer is already running");
            }

            var attendanceTime = (EmployeeAttendanceTime)Portal.CreateItem(Constants.CustomerServices.Objects.EmployeeAttendanceTime.Guid);
            // EmployeeId is set here because OnCreate fills it in only for interactive, non-API
            // sessions.
            attendanceTime.EmployeeId = Portal.User.ID;
            attendanceTime.DateStart = DateTime.Now;
            attendanceTime.SaveAndClose();
        }

        private LastAttendanceInfo GetLastAttendanceInfo()
        {
            if (Portal.User.IsAPIUser)
                return new LastAttendanceInfo() { State = EmployeeAttendanceTimeState.Disabled };

            // The query gives one row per open attendance record. When no record is open, the LEFT
            // JOIN still keeps the personnel row, with its attendance columns null.
            var attendanceTable = Portal.GetTable(
                $@"
SELECT Personnel_AttendanceServiceEnabled, EmployeeAttendanceTime_ID, EmployeeAttendanceTime_DateStart
FROM terpPersonnels
LEFT JOIN terpEmployeeAttendanceTimes ON EmployeeAttendanceTime_Personnel_ID = Personnel_ID AND EmployeeAttendanceTime_DateEnd IS NULL
WHERE Personnel_ID = {Portal.User.ID}");
            // Several rows mean several open records. This is logged, and disabled is returned so
            // that start and stop both refuse to act.
            if (attendanceTable.RowCount > 1)
            {
                ts.Error1($"Attendance time servise in a wrong state: more than one running attendance times for user {Portal.User.ID}");
                return new LastAttendanceInfo() { State = EmployeeAttendanceTimeState.Disabled };
            }

            if (!attendanceTable.GetValueAsBoolean(0, "Personnel_AttendanceServiceEnabled"))
                return new LastAttendanceInfo() { State = EmployeeAttendanceTimeState.Disabled };

            var attendanceId = attendanceTable.GetValueAsInt64(0, "EmployeeAttendanceTime_ID");
            // An ID of 0, the case with no open record joined, is read as a stopped timer.
            if (attendanceId == 0)
                return new LastAttendanceInfo() { State = EmployeeAttendanceTimeState.AttendanceTimerStopped };


            return new LastAttendanceInfo()
            {
                State = EmployeeAttendanceTimeState.AttendanceTimerRunning,
                Id = attendanceId,
                Start = attendanceTable.GetValueAsDateTime(0, "EmployeeAttendanceTime_DateStart")
            };
        }

        public EmployeeAttendanceTimeState GetEmployeeAttendanceTimeState()
        {
            return GetLastAttendanceInfo().State;
        }
    }
}
