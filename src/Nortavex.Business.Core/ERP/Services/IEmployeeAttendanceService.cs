/*
 * Declares an attendance timer: its state, an optional start time, starting it, and stopping it
 * with a bool result.
 */
using System;

namespace Nortavex.Business.ERP.Services
{
    public interface IEmployeeAttendanceService
    {
        EmployeeAttendanceTimeState GetEmployeeAttendanceTimeState();

        bool StopAttendanceTime();

        void StartAttendanceTime();

        DateTime? GetAttendanceStartTime();
    }
}
