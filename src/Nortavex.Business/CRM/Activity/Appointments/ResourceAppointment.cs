/*
 * ResourceAppointment is an activity that books one resource, usually as a child of a master
 * Appointment whose key fields it must copy. A new item with no dates gets a default interval from
 * the time service. When a master is referenced, the inherited fields are read-only, and before
 * saving they are checked against the parent Appointment's values. Inside the save script the
 * resource is checked for overlapping bookings that do not belong to the same master. In
 * interactive sessions a conflict aborts the save, while in batch mode it becomes a notification
 * to the assigned employee.
 */
using System;
using System.Collections;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using Microsoft.VisualBasic;
using Nortavex.Business;
using System.Linq;
using Nortavex.Business.CRM.Activity;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class ResourceAppointment : ActivityBase
    {
        public long ResourceId => Properties["Activity_Resource_ID"].ValueAsInt64;

        public Nortavex.ObjectModel.ItemUniqueId MasterAppointmentUniqueId 
        {
            get
            {
                // When the master reference holds a ResolveID instead of a number, the unique id
                // is built with id 0 and the ResolveID's InValue. Otherwise the stored numeric id
                // is used.
                var ri = Properties["Activity_Master_Activity_ID"].Value as ResolveID;
                if (ri != null)
                {
                    return new Nortavex.ObjectModel.ItemUniqueId(0, Constants.Activities.Objects.Appointment.Id, ri.InValue);
                }

                return new Nortavex.ObjectModel.ItemUniqueId(Properties["Activity_Master_Activity_ID"].ValueAsInt64, Constants.Activities.Objects.Appointment.Id);
            }
        }

        public Nortavex.ObjectModel.ItemUniqueId AssigneeUniqueId
        {
            get
            {
                // An id of 0 yields the empty unique id. Any other id gets its object type from
                // the portal lookup.
                var assignedToId = Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
                if (assignedToId == 0)
                {
                    return Nortavex.ObjectModel.ItemUniqueId.Empty;
                }
                else
                {
                    return new Nortavex.ObjectModel.ItemUniqueId(assignedToId, Portal.GetItemBOID(assignedToId));
                }
            }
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
        }

        /// <summary>
        /// Interval uses the raw stored dates. EffectiveInterval passes them through
        /// AppointmentToInteval with the all-day flag, and the conflict query uses that version.
        /// </summary>
        public DateTimeInterval Interval
        {
            get { return new DateTimeInterval(StartDate, EndDate); }
            set
            {
                StartDate = value.Start;
                EndDate = value.End;
            }
        }

        public DateTimeInterval EffectiveInterval
        {
            get { return EmployeeCalendarInterval.AppointmentToInteval(StartDate, EndDate, IsAllDay); }
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            // Only a new item (ID 0) with an empty interval gets the default. Dates that are
            // already set are kept.
            if (ID == 0)
            {
                if (this.Interval.IsEmpty)
                {
                    this.Interval = AppointmentInterval.GetDefaultInterval(ContainerFactory.GetItem<ITimeService>());
                }
            }
        }

        protected override void SetDefaultSecurity()
        {
            // The default security comes from the appointment registry setting, together with the
            // public security dimension.
            SetDefaultSecurity(Nortavex.Business.Constants.Activities.Registry.DefaultAppointmentSecurity, Nortavex.Business.Constants.Common.Dimensions.SecurityPublic.Id);
        }

        public static void OnAddActionsMenu(SharedActions sharedactions, long ItemID, BusinessObjectInfo boi)
        {
            // This only applies when the menu has a propertychange entry. The flag is set to false
            // and the single ShowTimeAs change action is added to that entry explicitly, with
            // values loaded from the cache.
            if (sharedactions.MenuItem.get_KeyExists("propertychange"))
            {
                sharedactions.MenuItem["BW2@AddPropertyChangeActions"] = false;

                MenuItem target = sharedactions.MenuItem.get_Item("propertychange");
                sharedactions.AddPropertyChangeActions(target, ItemID, boi, new PropertyChangeActionInfo[]
                {
                        new PropertyChangeActionInfo("Activity_ShowTimeAs_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadFromCache, false)
                });
            }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            switch (sender.Name)
            {
                // Turning all-day on cuts both dates to midnight. Turning it off leaves them
                // unchanged.
                case "Activity_IsAllDay":
                    if (sender.ValueAsBoolean == true)
                    {
                        StartDate = StartDate.Date;
                        EndDate = EndDate.Date;
                    }
                    break;
                case "Activity_ShowTimeAs_Dimension_ID":
                    // Choosing the private show-as value also forces the private security
                    // dimension. Choosing another value later does not reset it.
                    if (sender.ValueAsInt64 == Nortavex.Business.Constants.Activities.Dimensions.AppointmentShowAsPrivate.Id)
                    {
                        Properties["Activity_Private_Dimension_ID"].Value = Nortavex.Business.Constants.Common.Dimensions.SecurityPrivate.Id;
                    }
                    break;
            }
        }

        protected override void OnSyncUIState(BusinessProperty reason)
        {
            base.OnSyncUIState(reason);
            // A null reason also updates the time inputs, and inputs missing on the host form are
            // skipped.
            if (reason == null || string.Equals(reason.Name, "Activity_IsAllDay", StringComparison.InvariantCultureIgnoreCase))
            {
                string[] controlNames = { "InputTimeStart", "InputTimeEnd" };
                foreach (string controlName in controlNames)
                {
                    Control control = Host[controlName];
                    if (control != null)
                    {
                        control.Enabled = !IsAllDay;
                    }
                }
            }
        }

        protected override void OnBeforeSave(ref bool cancel)
        {
            base.OnBeforeSave(ref cancel);
            // The inheritance check runs only when a master is referenced. The all-day time check
            // below runs in every case.
            if (!MasterAppointmentUniqueId.IsEmpty)
            {
                AssertResourceAppointmentInheritsMasterPropertyValues();
            }

            if (IsAllDay)
            {
                if (StartDate.TimeOfDay != TimeSpan.Zero || EndDate.TimeOfDay != TimeSpan.Zero)
                {
                    throw new BW2CancelledException(string.Format("All day appointment start and end dates cannot have time component: [{0:g}, {1:g}]", StartDate, EndDate));
                }
            }
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);
            // The conflict check runs after the base save and receives the same DBScript, so any
            // batch-mode notification is written through that script.
            CheckConflicts(dbs);
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            // Do not allow direct editing of data inherited from master appointment
            if (!MasterAppointmentUniqueId.IsEmpty)
            {
                // These are the same fields whose values are compared with the master before
                // saving.
                foreach (string propertyName in ResourceAppointmentInheritedMasterPropertyNames)
                {
                    this.Properties[propertyName].ReadOnly = true;
                }
            }
        }

        /// <summary>
        /// These twelve property names drive both the read-only marking and the value comparison
        /// with the master. Adding a name here makes that field both locked and checked.
        /// </summary>
        static readonly string[] ResourceAppointmentInheritedMasterPropertyNames =
        {
            "Activity_DateStart",
            "Activity_DateEnd",
            "Activity_IsAllDay",
            "Activity_Subject",
            "Activity_Project_ID",
            "Activity_ProjectTask_ID",
            "Activity_Product_ID",
            "Activity_Location",
            "Activity_Account_ID",
            "Activity_AccountContact_ID",
            "Activity_AssignedTo_Personnel_ID",
            "Activity_Private_Dimension_ID"
        };

        private void AssertResourceAppointmentInheritsMasterPropertyValues()
        {
            // This guard repeats the caller's check and throws InvalidOperationException instead
            // of a cancellation.
            if (MasterAppointmentUniqueId.IsEmpty)
            {
                throw new InvalidOperationException("Cannot create resource appointment without master");
            }

            // The parent must be an Appointment whose ID matches the referenced master. Otherwise
            // the save is cancelled with the restriction key.
            var masterItem = this.Parent as Appointment;
            if (masterItem == null)
            {
                throw new BW2CancelledException("ResourceAppointment.PropertyChangeRestriction");
            }

            if (masterItem.ID != MasterAppointmentUniqueId.Id)
            {
                throw new BW2CancelledException("ResourceAppointment.PropertyChangeRestriction");
            }

            foreach (string propertyName in ResourceAppointmentInheritedMasterPropertyNames)
            {
                // object.Equals treats two nulls as equal and compares boxed values by value. The
                // first differing field, for example a changed subject, stops the save with a
                // message naming the field and both values.
                if (!object.Equals(this.Properties[propertyName].Value, masterItem.Properties[propertyName].Value))
                {
                    var lm = new LocalizableMessage("ResourceAppointment.PropertyChangeRestriction.ValueDifference", @"Resource appointment property [{propertyName}] has a value of [{value}] that differs from master appointment [{masterValue}]");
                    lm.SetTranslation("propertyName", propertyName);
                    lm.SetString("value", this.Properties[propertyName].Value?.ToString() ?? string.Empty);
                    lm.SetString("masterValue", masterItem.Properties[propertyName].Value?.ToString() ?? string.Empty);
                    throw new LocalizableException(lm);
                }
            }
        }

        private void CheckConflicts(DBScript dbs)
        {
            var masterAppointmentUniqueId = MasterAppointmentUniqueId;

            // A row conflicts when it books the same resource, is a resource appointment, is not
            // this item, and does not belong to the same master. It must also overlap strictly,
            // with an existing start before this end and an existing end after this start. So
            // 09:00–10:00 and 10:00–11:00 do not conflict. Both bounds come from the effective
            // interval converted to server time.
            string notificationViewScript = string.Format(
@"SELECT Activity_ID, Activity_AssignedTo_Personnel_ID, Activity_DateStart, Activity_DateEnd, Activity_Private_Dimension_ID
FROM terpActivities
WHERE Activity_Resource_ID = {0}
AND (Activity_Master_Activity_ID <> {1} OR Activity_Master_Activity_ID IS NULL)
AND Activity_DateStart < {2} 
AND Activity_DateEnd > {3}
AND Activity_BOID = {4}
AND Activity_ID <> {5}",
                this.ResourceId,
                masterAppointmentUniqueId.Id,
                BusinessProperty.GetTimeStamp(this.Portal.TimeZoneConversion.ToServerTime("Activity_DateStart", this.EffectiveInterval.End), DateFormat.GeneralDate),
                BusinessProperty.GetTimeStamp(this.Portal.TimeZoneConversion.ToServerTime("Activity_DateEnd", this.EffectiveInterval.Start), DateFormat.GeneralDate),
                Constants.Activities.Objects.AppointmentResource.Id,
                this.ID
                );
            var conflictingInformationTable = Portal.GetTableNoCacheUpdate(notificationViewScript);
            // If several rows conflict, only the first row's employee and times go into the
            // message.
            if (conflictingInformationTable.RowCount > 0)
            {
                var lm = new LocalizableMessage("ResourceAlreadyUsed", "Resource [{resourceId:Medium}] is already used by [{employeeId:Medium}] from [{start:g}] to [{end:g}])");
                lm.SetId("resourceId", this.ResourceId);
                lm.SetId("employeeId", conflictingInformationTable.GetValueAsInt64(0, "Activity_AssignedTo_Personnel_ID"));
                lm.SetDateTime("start", conflictingInformationTable.GetValueAsDateTime(0, "Activity_DateStart"));
                lm.SetDateTime("end", conflictingInformationTable.GetValueAsDateTime(0, "Activity_DateEnd"));

                // Show in interactive mode
                if (Application.Interactive)
                {
                    throw new LocalizableException(lm);
                }

                // Send notification in batch mode
                var notificationService = ContainerFactory.GetItem<INotificationService>();
                // The notification goes to this item's assignee, refers to the master appointment,
                // and carries the privacy dimension of the conflicting row. If there is no
                // assignee, the empty unique id is passed.
                var employeeUniqueId = this.AssigneeUniqueId;
                var notificationParameters = new NotificationParameters(
                    masterAppointmentUniqueId,
                    new LocalizableMessage("ResourceConflict", "Resource conflict"),
                    lm,
                    conflictingInformationTable.GetValueAsInt64(0, "Activity_Private_Dimension_ID")
                );
                notificationService.TryCreateNotification(dbs, employeeUniqueId, notificationParameters);
            }
        }

        public override bool IsStatusActive()
        {
            // Only the planned status counts as active. Completed and every other status count as
            // inactive.
            return Properties["Activity_Status_Dimension_ID"].ValueAsInt64 == Constants.Activities.Dimensions.AppointmentStatusPlanned.Id;
        }

        public override string GetStatusCompletedGUID()
        {
            return Constants.Activities.Dimensions.AppointmentStatusCompleted.Guid;
        }
    }
}
