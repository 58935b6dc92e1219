/*
 * Builds a task view of one raw activity row. TryCreate checks the row's business object id and
 * only then runs the private constructor, which reads the status and the start, reminder and end
 * dates.
 */
using System;
using Nortavex.Business.CRM.Activity;
using static Nortavex.Business.Constants.Activities.Objects;

namespace Nortavex.Connector.Portal
{
    public class PortalTask : PortalActivityItem
    {
        private PortalTask(PortalRawDataBase rawDataBase) : base(rawDataBase)
        {
            // Reminder and end dates stay null when the column holds DateTime.MinValue, meaning no
            // date is set.
            TaskStatus = ParseTaskStatus(rawDataBase);
            // The start date is not checked, so an unset start stays DateTime.MinValue.
            StartDate = rawDataBase.GetDate("Activity_DateStart");

            var reminder = rawDataBase.GetDate("Activity_DateReminder");
            if (reminder > DateTime.MinValue)
                ReminderDate = reminder;
            
            var end = rawDataBase.GetDate("Activity_DateEnd");
            // default(DateTime) equals DateTime.MinValue, so this test matches the reminder test
            // above.
            if (end != default(DateTime))
                EndDate = end;
        }

        public DateTime StartDate { get; private set; }
        public DateTime? EndDate { get; private set; }
        public DateTime? ReminderDate { get; private set; }
        public TaskStatus TaskStatus { get; private set; }
        
        /// <summary>
        /// Returns null for any row that is not a task.
        /// </summary>
        public static PortalTask TryCreate(PortalRawDataBase rawDataBase)
        {
            // Boid reads Recurrence_BOID when the table has that column, so a recurrence row is
            // matched by its own type.
            if (rawDataBase.Boid == Task.Id)
                return new PortalTask(rawDataBase);
            return null;
        }

        public override string ToString()
        {
            // Subject and Id also come from the recurrence columns when the table has them.
            return $"Task [{Subject}] on [{StartDate:yyyy-MM-dd HH:mm}], id [{Id}]";
        }
    }
}
