/*
 * Lists three attendance timer states, disabled, running and stopped, numbered 0 to 2.
 */
namespace Nortavex.Business.ERP.Services
{
    public enum EmployeeAttendanceTimeState
    {
        Disabled,
        AttendanceTimerRunning,
        AttendanceTimerStopped
    }
}
