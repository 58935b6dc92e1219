/*
 * Absence models an absence as a work-calendar exception whose start, end and all-day flag are
 * read and written through the activity date and flag properties. When the all-day flag is
 * switched on, both dates are cut to midnight, and the start and end time inputs are disabled
 * while it is set. An interactive save that changes the employee or the exception dates first asks
 * the employee disposition service whether the absence overlaps planned work, and lets the user
 * confirm or cancel. Every save then rejects an all-day absence with a time part. MarkComplete,
 * Approve and Refuse are callable actions that only set property values and do not save.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.WorkCalendars;
using OblaTec.BusinessSuite.Extensions;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.ResourceDisposition;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class Absence : WorkCalendarExceptionBase
    {
        [CallableAction]
        public void MarkComplete()
        {
            // Setting the status to completed and the read flag together means a completed absence
            // no longer appears as unread.
            Properties["Activity_Status_Dimension_ID"].Value = Constants.Activities.Dimensions.AppointmentStatusCompleted.Id;
            ItemRead = true;
        }

        public DateTime StartDate
        {
            get { return this.Properties["Activity_DateStart"].ValueAsDateTime; }
            set { this.Properties["Activity_DateStart"].Value = value; }
        }

        public DateTime EndDate
        {
            get { return this.Properties["Activity_DateEnd"].ValueAsDateTime; }
            set { this.Properties["Activity_DateEnd"].Value = value; }
        }

        public bool IsAllDay
        {
            get { return this.Properties["Activity_IsAllDay"].ValueAsBoolean; }
            set { this.Properties["Activity_IsAllDay"].Value = value; }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            // Only switching the flag on changes the dates, so 03.03 14:30 becomes 03.03 00:00.
            // Switching it off leaves the midnight values as they are.
            if (string.Equals(sender.Name, "Activity_IsAllDay", StringComparison.InvariantCultureIgnoreCase) && IsAllDay)
            {
                StartDate = StartDate.Date;
                EndDate = EndDate.Date;
            }
        }

        protected override void OnSyncUIState(BusinessProperty reason)
        {
            base.OnSyncUIState(reason);
            // A null reason is handled like an all-day change, so a full UI sync also sets the
            // time inputs.
            if (reason == null || string.Equals(reason.Name, "Activity_IsAllDay", StringComparison.InvariantCultureIgnoreCase))
            {
                string[] controlNames = { "InputTimeStart", "InputTimeEnd" };
                foreach (string controlName in controlNames)
                {
                    // Time controls that the host form does not contain are skipped.
                    Control control = Host[controlName];
                    if (control != null)
                    {
                        control.Enabled = !IsAllDay;
                    }
                }
            }
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            // The disposition check runs only if the base class did not cancel and the session is
            // interactive, so batch saves never show the warning.
            if (!Cancel && Application.Interactive)
            {
                if (Properties["WorkCalendarException_Personnel_ID"].HasChanged || Properties["WorkCalendarException_DateStart"].HasChanged ||
                    Properties["WorkCalendarException_DateEnd"].HasChanged)
                {
                    long empId = Properties["WorkCalendarException_Personnel_ID"].ValueAsInt64;
                    // The interval comes from the activity dates and all-day flag, not from the
                    // exception date properties whose changes trigger this check.
                    DateTimeInterval interval = EmployeeCalendarInterval.AppointmentToInteval(StartDate, EndDate, IsAllDay);
                    IEmployeeDisposition disposition = EmployeeDispositionFactory.Instance;
                    try
                    {
                        // A null result means no overallocation. If the user declines the warning,
                        // the plain exception thrown below is caught by the general handler and
                        // becomes a BW2CancelledException with the message "Employee disposition
                        // validation failed: Operation cancelled".
                        Overallocation overallocation = disposition.ValidateNonWorkTime(new NonWorkTimeInfo(ID, empId, interval.Start, interval.End));
                        if (overallocation != null)
                        {
                            if (!ResourceDispositionExtensions.ShowOverallocationWarningAndContinue(this, overallocation))
                            {
                                throw new Exception("Operation cancelled");
                            }
                        }
                    }
                    catch (BW2CancelledException e)
                    {
                        throw e;
                    }
                    catch (Exception e)
                    {
                        throw new BW2CancelledException(string.Concat("Employee disposition validation failed: ", e.Message));
                    }
                }
            }

            // This runs for interactive and batch saves alike. For example, an all-day absence
            // from 00:00 to 09:15 is rejected with both values in the message.
            if (IsAllDay)
            {
                if (StartDate.TimeOfDay != TimeSpan.Zero || EndDate.TimeOfDay != TimeSpan.Zero)
                {
                    throw new BW2CancelledException(string.Format("All day appointment start and end dates cannot have time component: [{0:g}, {1:g}]", StartDate, EndDate));
                }
            }
        }

        [CallableAction(CallableActionMode.None)]
        public void Approve()
        {
            // Approve and Refuse fill the same three visum fields and differ only in the status.
            // The approver is the current portal user and the date is the local time.
            Properties["WorkCalendarException_Visum_Status_Dimension_ID"].Value = WorkCalendarExceptionStatus.ID.Approved;
            Properties["WorkCalendarException_Visum_Personnel_ID"].Value = Portal.User.ID;
            Properties["WorkCalendarException_Visum_Date"].Value = DateTime.Now;
        }

        [CallableAction(CallableActionMode.None)]
        public void Refuse()
        {
            Properties["WorkCalendarException_Visum_Status_Dimension_ID"].Value = WorkCalendarExceptionStatus.ID.Refused;
            Properties["WorkCalendarException_Visum_Personnel_ID"].Value = Portal.User.ID;
            Properties["WorkCalendarException_Visum_Date"].Value = DateTime.Now;
        }
    }
}
