/*
 * A business item that keeps a date range and two lists of ids handed in by callers, and narrows
 * two grids on its host to those ids before layout. StartDate and EndDate read and write runtime
 * date properties that OnCreate registers, so they work only after OnCreate has run.
 * SetAppointmentAttendees and SetConflictingAppointments fill the lists, and OnBeforeLayout turns
 * each list into an SQL IN filter. Ids added after a layout reach the grids only when
 * OnBeforeLayout runs again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using Nortavex.Business;
using Nortavex.Business.CRM;

namespace Nortavex.Business.CRM.Activity
{
    /// <summary>
    /// Wizard showing a new appointment's attendees and the appointments clashing with it.
    /// </summary>
    public class AppointmentAttendeeConflictWizard : BusinessItem
    {
        /// <summary>
        /// Runtime property key behind StartDate, registered as a date property in OnCreate;
        /// EndDatePropertyName does the same for EndDate.
        /// </summary>
        private const string StartDatePropertyName = "Runtime_DateStart";

        private const string EndDatePropertyName = "Runtime_DateEnd";

        /// <summary>
        /// Employee ids spliced into the attendee grid's Personnel_ID filter; this class only
        /// appends to it and never clears it.
        /// </summary>
        private readonly List<long> appointmentAttendeeAndOrganizerEmployeeIds = new List<long>();

        /// <summary>
        /// Each interval's UniqueId.Id becomes one Activity_ID in the appointment grid's filter.
        /// </summary>
        private readonly List<EmployeeCalendarInterval> conflictingAppointments = new List<EmployeeCalendarInterval>();

        /// <summary>
        /// Host control names looked up in OnBeforeLayout; a control that is missing or is not a
        /// TreeGrid is skipped without error.
        /// </summary>
        private const string ConflictingAppointmentTreeGridName = "TGAppointments";

        private const string AttendeesTreeGridName = "TGAttendees";

        public DateTime StartDate
        {
            get => this.Properties[AppointmentAttendeeConflictWizard.StartDatePropertyName].ValueAsDateTime;
            set => this.Properties[AppointmentAttendeeConflictWizard.StartDatePropertyName].Value = value;
        }

        public DateTime EndDate
        {
            get => this.Properties[AppointmentAttendeeConflictWizard.EndDatePropertyName].ValueAsDateTime;
            set => this.Properties[AppointmentAttendeeConflictWizard.EndDatePropertyName].Value = value;
        }

        public void SetAppointmentAttendees(IEnumerable<long> employeeIds)
        {
            // Appends without clearing, so repeated calls accumulate ids, duplicates included.
            appointmentAttendeeAndOrganizerEmployeeIds.AddRange(employeeIds);
        }

        /// <summary>
        /// Appends like SetAppointmentAttendees, so two calls with one conflict each put two ids in
        /// the restriction.
        /// </summary>
        public void SetConflictingAppointments(IEnumerable<EmployeeCalendarInterval> conflicts)
        {
            conflictingAppointments.AddRange(conflicts);
        }

        protected override void OnCreate()
        {
            base.OnCreate();
            this.Properties.Add(
                AppointmentAttendeeConflictWizard.StartDatePropertyName,
                BusinessProperty.BusinessPropertyDataTypeEnum.tDate);
            this.Properties.Add(
                AppointmentAttendeeConflictWizard.EndDatePropertyName,
                BusinessProperty.BusinessPropertyDataTypeEnum.tDate);
        }

        protected override void OnBeforeLayout()
        {
            base.OnBeforeLayout();
            // The grid is restricted to conflict ids; the always-present 0 keeps the list
            // non-empty, and "0 = 1" shows no rows when there are no conflicts.
            if (this.Host[ConflictingAppointmentTreeGridName] is TreeGrid appointmentGrid)
            {
                // Example: conflicts with ids 17 and 42 give "Activity_ID IN (0, 17,42)".
                appointmentGrid.SQLRestriction = this.conflictingAppointments.Any()
                    ? $"Activity_ID IN (0, {string.Join(",", this.conflictingAppointments.Select(x => x.UniqueId.Id))})"
                    : "0 = 1";
            }

            if (this.Host[AttendeesTreeGridName] is TreeGrid attendeeGrid)
            {
                // Same pattern for attendees: with no ids the grid is empty instead of
                // unrestricted.
                attendeeGrid.SQLRestriction = this.appointmentAttendeeAndOrganizerEmployeeIds.Any()
                    ? $"Personnel_ID IN (0, {string.Join(",", this.appointmentAttendeeAndOrganizerEmployeeIds)})"
                    : "0 = 1";
            }
        }
    }
}
