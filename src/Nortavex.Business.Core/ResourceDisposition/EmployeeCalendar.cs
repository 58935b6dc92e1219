/*
 * Ties a WorkCalendar, built from a given calendar, to one employee assignment period [Start, End)
 * whose bounds are truncated to dates at construction. Through the id-based overloads it accepts
 * additional work times and reductions only when they start inside that period.
 */
namespace Nortavex.Business.ResourceDisposition
{
    public class EmployeeCalendar : WorkCalendar
    {
        public long AssignmentId { get; private set; }
        public System.DateTime Start { get; private set; }
        public System.DateTime End { get; private set; }

        public EmployeeCalendar(long assignmentId, WorkCalendar workcalendar, System.DateTime start, System.DateTime end)
            : base(workcalendar)
        {
            Start = start.Date;
            End = end.Date;

            // Equal bounds are allowed and give an empty period.
            if (Start > End)
            {
                throw new System.ArgumentException(string.Format("Calendar end date should be greater than the start date: [{0:yyyy:MM:dd}, {1:yyyy:MM:dd})", Start, End));
            }

            AssignmentId = assignmentId;
        }

        public override void AddAdditionalWorkTime(long id, System.DateTime start, System.DateTime end, string name)
        {
            if (IsEffectiveOn(start))
            {
                base.AddAdditionalWorkTime(id, start, end, name);
            }
        }

        public override void AddWorkTimeReduction(long id, System.DateTime start, System.DateTime end, string name)
        {
            if (IsEffectiveOn(start))
            {
                base.AddWorkTimeReduction(id, start, end, name);
            }
        }

        /// <summary>
        /// Unlike the constructor, this does not truncate the new end to a date.
        /// </summary>
        public void ChangeEnd(System.DateTime end)
        {
            if (end < Start)
            {
                throw new System.ArgumentException(string.Format("Calendar end date cannot be assigned a value less than the start date: {0:yyyy:MM:dd},{1:yyyy:MM:dd}", Start, end));
            }

            End = end;
        }

        public bool IsEffectiveOn(System.DateTime date)
        {
            if (Start <= date && End > date)
            {
                return true;
            }
            // Lets an open-ended period count as effective on DateTime.MaxValue itself, which the
            // exclusive End check alone would reject.
            return date == System.DateTime.MaxValue && End == System.DateTime.MaxValue;
        }
    }
}
