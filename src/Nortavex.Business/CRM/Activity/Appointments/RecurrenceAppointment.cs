/*
 * Represents a recurring appointment series and expands its pattern into individual Appointment
 * items, opens stored occurrences, and deletes one occurrence, this and later ones, or the whole
 * series. An occurrence is built by loading the block dates for the window, asking the pattern for
 * intervals that skip them, and copying the series' properties, attendees and resources into a new
 * unsaved Appointment for each interval. Attendees and resources are always read from the master
 * series, so a participant copy, which carries a master ID, resolves to its master's lists. Saving
 * a changed invitation status pushes it to every stored occurrence through the DB script and, for
 * participant copies, queues a reply event. The static delete hook removes stored occurrences and
 * attendee items before the default delete runs.
 */
using OblaTec.BusinessSuite.Recurrences;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.Common;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.CRM.Activity.Appointments
{
	using Activities = Nortavex.Business.Constants.Activities;
	using Common = Nortavex.Business.Constants.Common;
	using Organization = Nortavex.Business.Constants.Organization;

	public class RecurrenceAppointment : RecurrenceBase, IRecurrenceItem<Appointment>, IAppointmentAttendeeEventSource
{
		/// <summary>
		/// Lazy, so the container is only resolved when the save or end-recurrence paths first need
		/// the event service.
		/// </summary>
		Lazy<IAppointmentAttendeeEventService> appointmentAttendeeEventService = new Lazy<IAppointmentAttendeeEventService>(() => ContainerFactory.GetItem<IAppointmentAttendeeEventService>());
		/// <summary>
		/// Set by UpdateInvitationStatus(status, text) and read only in OnSaveInternal when the
		/// reply event is queued, so it must be set before Save for the text to go out.
		/// </summary>
		string attendeeeReplyCustomText;

		public long MasterRecurrenceId => Properties["Recurrence_Master_Recurrence_ID"].ValueAsInt64;
		public bool IsAttendeeRecurrence => Properties["Recurrence_CreatedAsParticipant"].ValueAsBoolean;
		public string Subject => Properties["Recurrence_Subject"].ValueAsString;
		public string Location { get => Properties["Recurrence_Location"].ValueAsString; set => Properties["Recurrence_Location"].Value = value; }
		public bool IsAllDay { get => Properties["Recurrence_IsAllDay"].ValueAsBoolean; set => Properties["Recurrence_IsAllDay"].Value = value; }
		/// <summary>
		/// Uses the stored calendar UID when present; otherwise builds one from the portal GUID,
		/// the master ID and this ID, which is why an unsaved series with ID 0 throws.
		/// </summary>
		public string ICalUid
		{
			get
			{
				if (!string.IsNullOrEmpty(Properties["Recurrence_CalendarUID"].ValueAsString))
				{
					return Properties["Recurrence_CalendarUID"].ValueAsString;
				}
				if (ID == 0)
				{
					throw new InvalidOperationException("Cannot generate ICalUid for a new reccurrence");
				}
				return new CalendarUid(Portal.GUID, MasterRecurrenceId, ID).ToString();
			}
		}
		/// <summary>
		/// A participant copy gets an empty organizer item ID; any other series uses its assignee
		/// as the organizer item.
		/// </summary>
		public AppointmentOrganizer Organizer => new AppointmentOrganizer(Properties["Recurrence_OrganizerName"].ValueAsString, Properties["Recurrence_OrganizerEmail"].ValueAsString, IsAttendeeRecurrence ? ItemUniqueId.Empty : AssigneeUniqueId);

		/// <summary>
		/// The series acts as its own event source: not an occurrence or exception, and its start
		/// and end both combine StartDate with a time of day, e.g. StartTime 09:30 and EndTime
		/// 10:15 give 09:30 to 10:15 on the first date.
		/// </summary>
		bool IAppointmentAttendeeEventSource.IsOccurrence => false;
		bool IAppointmentAttendeeEventSource.IsRecurrenceException => false;
		DateTime IAppointmentAttendeeEventSource.OriginalStartDate => StartDate.Add(StartTime);
		bool IAppointmentAttendeeEventSource.AffectsExistingAttendees => true;
		DateTime IAppointmentAttendeeEventSource.StartDate => StartDate.Add(StartTime);
		DateTime IAppointmentAttendeeEventSource.EndDate => StartDate.Add(EndTime);
		/// <summary>
		/// Only the public security dimension counts as public; an empty or any other privacy value
		/// is treated as not public.
		/// </summary>
		bool IAppointmentAttendeeEventSource.IsPublic => Properties["Recurrence_Private_Dimension_ID"].ValueAsInt64 == Common.Dimensions.SecurityPublic.Id;

		/// <summary>
		/// Choosing the private show-as value forces privacy to private; switching to another
		/// show-as value leaves privacy as it was.
		/// </summary>
		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);
			if (sender.Name.Equals("Recurrence_ShowTimeAs_Dimension_ID", StringComparison.InvariantCultureIgnoreCase))
			{
				if (sender.ValueAsInt64 == Activities.Dimensions.AppointmentShowAsPrivate.Id)
				{
					Properties["Recurrence_Private_Dimension_ID"].Value = Common.Dimensions.SecurityPrivate.Id;
				}
			}
		}

		/// <summary>
		/// Uses a one-day window; SingleOrDefault throws if the pattern yields two intervals that
		/// day, and no interval becomes an ArgumentException.
		/// </summary>
		public Appointment CreateOccurrenceItem(DateTime date) =>
			CreateOccurrenceItems(date, date).SingleOrDefault() ??
				throw new ArgumentException(string.Format("Recurrence has no occurrences on {0:d}", date));

		/// <summary>
		/// Attendees and resources are loaded once and shared by every appointment built here; the
		/// appointments are new and unsaved, and blocked dates never produce one.
		/// </summary>
		public IReadOnlyList<Appointment> CreateOccurrenceItems(DateTime startDate, DateTime endDate)
		{
			var blockedOccurrences = new RecurrenceBlockDatesService(Portal).LoadBlockDates(new DateTimeInterval(startDate, endDate), ID);
			var occurrences = RecurrencePattern.GetOccurrences(startDate, endDate, blockedOccurrences);
			var attendees = LoadAttendees();
			var resources = LoadResources();
			return occurrences.Select(interval => CreateAppointment(interval.Start, interval.End, attendees, resources)).ToList();
		}

		/// <summary>
		/// Matches on the original start date, not the current start, so an occurrence moved to
		/// another day is still found; returns null when none is stored.
		/// </summary>
		public Appointment OpenOccurrenceItem(DateTime date)
		{
			var sql = string.Format(
				@"SELECT Activity_ID
FROM terpActivities
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE Activity_Recurrence_ID = {0} AND CAST(CalendarActivity_DateOriginalStart AS date) = {1}", ID, BusinessProperty.GetTimeStamp(date.Date));
			var appointmentId = Portal.GetTable(sql).GetTableRows().Select(r => Convert.ToInt64(r["Activity_ID"])).SingleOrDefault();
			return appointmentId == 0 ? null : OpenTypedItem<Appointment>(appointmentId, Activities.Objects.Appointment.Id);
		}

		/// <summary>
		/// Organizer name and email are filled from the assignee only for a series owned by this
		/// user and only when no email is set yet; an all-day series must have both times at 00:00
		/// or the save is cancelled.
		/// </summary>
		protected override void OnBeforeSave(ref bool Cancel)
		{
			base.OnBeforeSave(ref Cancel);
			if (!IsAttendeeRecurrence && Properties["Recurrence_OrganizerEmail"].IsEmpty)
			{
				Properties["Recurrence_OrganizerName"].ManagedValue = Portal.Cache.GetItemTextMedium(AssigneeUniqueId.Id);
				Properties["Recurrence_OrganizerEmail"].ManagedValue = ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(AssigneeUniqueId);
			}
			if (IsAllDay && (StartTime != TimeSpan.Zero || EndTime != TimeSpan.Zero))
			{
				throw new BW2CancelledException(string.Format("All day recurrence start and end times should be 00:00: [{0}, {1}]", StartTime, EndTime));
			}
		}

		/// <summary>
		/// Runs after the base save has queued its SQL, and acts only when the status changed to
		/// something other than pending.
		/// </summary>
		protected override void OnSaveInternal(DBScript dbs, System.Collections.Hashtable propertyResolver)
		{
			base.OnSaveInternal(dbs, propertyResolver);
			var invitationStatusProperty = Properties["Recurrence_InvitationStatus_Dimension_ID"];
			if (invitationStatusProperty.HasChanged && invitationStatusProperty.ValueAsInt64 != Activities.Dimensions.AppointmentInvitationStatusPending.Id)
			{
				if (IsAttendeeRecurrence)
				{
					// Describes this user's reply: the copy itself as attendee, the master series
					// as parent and the assignee as the related item.
					var attendee = new AppointmentAttendee(UniqueId, new ItemUniqueId(MasterRecurrenceId, Activities.Objects.AppointmentRecurrence.Id), AssigneeUniqueId,
						ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(AssigneeUniqueId), 0);
					appointmentAttendeeEventService.Value.QueueAppointmentInvitationStatusUpdatedToDBScript(dbs, this, attendee, invitationStatusProperty.ValueAsInt64.ParseParticipantStatus(), attendeeeReplyCustomText);
				}
				// Copies the new status to all stored occurrences whether or not this is a
				// participant copy.
				UpdateInvitationStatus(dbs);
			}
		}

		/// <summary>
		/// The UPDATE joins the series row, so each occurrence takes the status value just saved in
		/// the same script; the SELECT fills result set UPD with the affected IDs so a mutation can
		/// be written for each one.
		/// </summary>
		void UpdateInvitationStatus(DBScript dbs)
		{
			var sql = string.Format(
				@"UPDATE twofCalendarActivities Set CalendarActivity_InvitationStatus_Dimension_ID = Recurrence_InvitationStatus_Dimension_ID
FROM terpActivities
JOIN twofCalendarActivities On CalendarActivity_ID = Activity_ID
JOIN terpRecurrences On Recurrence_ID = Activity_Recurrence_ID
WHERE Activity_Recurrence_ID = {0}
AND Activity_BOID = {1}", ID, Activities.Objects.Appointment.Id);
			dbs.AddSQL(sql);
			dbs.AddSelect("UPD", string.Format("SELECT Activity_ID, Activity_BOID FROM terpActivities WHERE Activity_Recurrence_ID = {0} AND Activity_BOID = {1}", ID, Activities.Objects.Appointment.Id));
			dbs.AddWriteMutationsForEach("[{ForEach.ResultSet.UPD.0}]", Activities.Objects.Appointment.Id);
		}

		/// <summary>
		/// Unchecked or hard deletes go straight to the base delete with no occurrence or attendee
		/// handling.
		/// </summary>
		public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
		{
			//In case this recurrence item is going to be hard-deleted or delete was triggered from a datbase level, do not override the delete mechanism.
			if (DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
			{
				ReflectionInfo.InvokeBaseClass();
				return;
			}

			//Check if there's a caller sent an excepting occurrence ID, so it will be excluded from deletion (this is required when deleting one occurrence).
			var deletingExceptingOccurrenceId = DeleteInfo.get_CustomItem(DeleteExceptOccurrenceId) != null ? (long)DeleteInfo.get_CustomItem(DeleteExceptOccurrenceId) : 0;
			// The master-ID filter means only a master series returns occurrences; a participant
			// copy deletes none here and only handles attendees.
			var sql = string.Format(
@"SELECT Activity_ID, Activity_BOID
FROM terpRecurrences
JOIN terpActivities ON Activity_Recurrence_ID = Recurrence_ID
WHERE Activity_Recurrence_ID = {0}
AND Recurrence_Master_Recurrence_ID IS NULL", ItemID);
			var occurrences = DeleteInfo.Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(r => new ItemUniqueId(r.AsInt64("Activity_ID"), r.AsInt64("Activity_BOID"))).ToList();
			// The DeleteByRecurrence marker is set on the shared DeleteInfo before any occurrence
			// is deleted.
			DeleteInfo.set_CustomItem(DeleteByRecurrence, 1);
			foreach (var occurrence in occurrences)
			{
				if (occurrence.Id != deletingExceptingOccurrenceId)
				{
					// Each occurrence except the excepted one is force-deleted; with no custom
					// item the excepted ID is 0.
					DeleteInfo.SetForceDelete(occurrence.Id);
					DeleteInfo.DeleteItem(occurrence);
				}
			}

			// ItemID is used as the master ID, and the deletion event is queued with the attendee
			// list before those attendee items are deleted.
			var attendees = LoadAttendees(DeleteInfo.Portal, ItemID);
			var eventSource = AppointmentAttendeeEventSource.GetByRecurrenceId(DeleteInfo.Portal, ItemID);
			ContainerFactory.GetItem<IAppointmentAttendeeEventService>().QueueAppointmentDeletedToDBScript(DeleteInfo.AdditionalDBScript, eventSource, attendees);
			foreach (var attendee in attendees)
			{
				DeleteInfo.DeleteItem(attendee.UniqueId);
			}
			ReflectionInfo.InvokeBaseClass();
		}

		/// <summary>
		/// Interactive overload: the dialog offers only single or this-and-future, defaulting to
		/// single; cancelling returns false, and the time part of the date is dropped.
		/// </summary>
		public bool DeleteOccurrenceItem(DateTime date)
		{
			var updateMode = OccurrenceUpdateModeDialog.AskOccurrenceUpdateMode(this, new[] { OccurrenceUpdateMode.Occurrence, OccurrenceUpdateMode.ThisAndFutureOccurrences }, OccurrenceUpdateMode.Occurrence);
			if (!updateMode.HasValue)
			{
				return false;
			}
			DeleteOccurrenceItem(date.Date, updateMode.Value);
			return true;
		}

		/// <summary>
		/// Participant copies cannot delete occurrences; a single occurrence is first built and
		/// saved so that a stored item exists for Delete, and is closed in finally even if either
		/// call throws.
		/// </summary>
		public void DeleteOccurrenceItem(DateTime date, OccurrenceUpdateMode updateMode)
		{
			if (IsAttendeeRecurrence)
			{
				throw new BW2CancelledException("AppointmentAttendee.DeleteRestriction");
			}
			if (updateMode == OccurrenceUpdateMode.Occurrence)
			{
				var occurrence = CreateOccurrenceItem(date);
				try
				{
					occurrence.Save();
					occurrence.Delete();
				}
				finally
				{
					BusinessItem.CloseItemIfOpen(occurrence);
				}
			}
			else if (updateMode == OccurrenceUpdateMode.ThisAndFutureOccurrences)
			{
				CreateOccurrenceItem(date).DeleteThisAndFutureOccurrences();
			}
			else if (updateMode == OccurrenceUpdateMode.Recurrence)
			{
				Delete();
			}
		}

		/// <summary>
		/// Only sets properties; nothing is saved until Save runs. Show-as is derived from the
		/// reply and the current show-as, and a decline also clears the reminder.
		/// </summary>
		public void UpdateInvitationStatus(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			Properties["Recurrence_InvitationStatus_Dimension_ID"].ManagedValue = partStatus.ToGuid();
			attendeeeReplyCustomText = customText;
			var showTimeAsId = partStatus.ToShowAsDimensionId(Properties["Recurrence_ShowTimeAs_Dimension_ID"].ValueAsInt64);
			Properties["Recurrence_ShowTimeAs_Dimension_ID"].ManagedValue = showTimeAsId;
			if (partStatus == CalendarInvitationParticipantStatus.Declined)
			{
				Properties["Recurrence_DateReminder"].ManagedValue = null;
			}
		}

		/// <summary>
		/// Ends this series and every employee attendee's series copy at the same date, queues an
		/// update event with the same list as old and new attendees, then saves this series into
		/// the same script.
		/// </summary>
		public void EndRecurrenceToDBScript(DBScript dbs, DateTime? endDate)
		{
			if (IsAttendeeRecurrence)
			{
				throw new BW2CancelledException("AppointmentAttendee.PropertyChangeRestriction");
			}
			EndDate = endDate;
			var attendees = LoadAttendees();
			foreach (var attendee in attendees)
			{
				if (attendee.RelatedItemUniqueId.Boid == Organization.Objects.Employee.Id)
				{
					// For an employee attendee the attendee ID is opened as a series item,
					// matching the participant-copy rows that LoadAttendees builds from
					// terpRecurrences.
					var recurrence = OpenTypedItem<RecurrenceAppointment>(attendee.UniqueId.Id, Activities.Objects.AppointmentRecurrence.Id);
					try
					{
						recurrence.EndDate = endDate;
						recurrence.SaveAndCloseToDBScript(dbs);
					}
					finally
					{
						BusinessItem.CloseItemIfOpen(recurrence);
					}
				}
			}
			appointmentAttendeeEventService.Value.QueueAppointmentUpdatedToDBScript(dbs, this, attendees, attendees);
			SaveAndCloseToDBScript(dbs);
		}

		/// <summary>
		/// Times are set before InitByRecurrenceAppointment; attendee copies get empty IDs and
		/// pending status, AssignedFrom is cleared when it equals AssignedTo, status is copied only
		/// when nonzero, and an appointment built from a participant copy is read-only.
		/// </summary>
		Appointment CreateAppointment(DateTime startDate, DateTime endDate, IReadOnlyList<AppointmentAttendee> attendees, IReadOnlyList<AppointmentResource> resources)
		{
			var biAppointment = CreateTypedItem<Appointment>(Activities.Objects.Appointment.Guid, true);
			var occurrenceAttendees = attendees.Select(x => new AppointmentAttendee(ItemUniqueId.Empty, biAppointment.UniqueId, x.RelatedItemUniqueId, x.Email, Activities.Dimensions.AppointmentInvitationStatusPending.Id)).ToList();
			var occurrenceResources = resources.Select(x => new AppointmentResource(ItemUniqueId.Empty, biAppointment.UniqueId, x.ResouceUniqueId)).ToList();
			biAppointment.Properties["Activity_DateStart"].Value = startDate;
			biAppointment.Properties["CalendarActivity_DateOriginalStart"].Value = startDate;
			biAppointment.Properties["Activity_DateEnd"].Value = endDate;
			if (!Properties["Recurrence_DateReminder"].IsEmpty)
			{
				biAppointment.Properties["Runtime_ReminderDuration"].ManagedValue = Properties["Recurrence_DateReminder"].ValueAsInt32;
			}
			biAppointment.InitByRecurrenceAppointment(this, occurrenceAttendees, occurrenceResources);
			foreach (var property in RecurrenceService.AppointmentCreateProperties)
			{
				biAppointment.Properties[property.Item2].ManagedValue = Properties[property.Item1].Value;
			}
			biAppointment.Properties["Activity_CreatedAsParticipant"].ManagedValue = Properties["Recurrence_CreatedAsParticipant"].Value;
			biAppointment.Properties["CalendarActivity_OrganizerName"].ManagedValue = Properties["Recurrence_OrganizerName"].Value;
			biAppointment.Properties["CalendarActivity_OrganizerEmail"].ManagedValue = Properties["Recurrence_OrganizerEmail"].Value;
			if (biAppointment.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64 == biAppointment.Properties["Activity_AssignedFrom_Personnel_ID"].ValueAsInt64)
			{
				biAppointment.Properties["Activity_AssignedFrom_Personnel_ID"].Value = null;
			}
			biAppointment.Properties["Activity_Recurrence_ID"].Value = ID;
			if (Properties["Recurrence_Status_Dimension_ID"].ValueAsInt64 != 0)
			{
				biAppointment.Properties["Activity_Status_Dimension_ID"].Value = Properties["Recurrence_Status_Dimension_ID"].ValueAsInt64;
			}
			foreach (var attendee in occurrenceAttendees)
			{
				biAppointment.AddAttendeeReadOnly(attendee);
			}
			foreach (var resource in occurrenceResources)
			{
				biAppointment.AddResource(resource);
			}
			if (MasterRecurrenceId != 0)
			{
				biAppointment.ReadOnly = true;
			}
			return biAppointment;
		}

		/// <summary>
		/// Resolves to the master series, so a copy with ID 57 and master 12 loads the attendees of
		/// 12.
		/// </summary>
		public IReadOnlyList<AppointmentAttendee> LoadAttendees()
		{
			var masterRecurrenceId = MasterRecurrenceId != 0 ? MasterRecurrenceId : ID;
			return LoadAttendees(Portal, masterRecurrenceId);
		}

		/// <summary>
		/// Merges two sources, both parented to the master series: attendee rows, whose item is the
		/// contact or else the account, and participant-copy series rows, whose item is the
		/// personnel entry.
		/// </summary>
		public static IReadOnlyList<AppointmentAttendee> LoadAttendees(Portal portal, long masterRecurrenceId)
		{
			var sql =
				@"SELECT RecurrenceAttendee_ID, RecurrenceAttendee_BOID, RecurrenceAttendee_Recurrence_ID, RecurrenceAttendee_InvitationEmail, RecurrenceAttendee_InvitationStatus_Dimension_ID
, COALESCE(RecurrenceAttendee_AccountContact_ID, RecurrenceAttendee_Account_ID) AS ItemId
FROM terpRecurrenceAttendees
WHERE RecurrenceAttendee_Recurrence_ID = " + masterRecurrenceId;
			var attendees = portal.GetTable(sql).GetTableRows().Select(r =>
			{
				var itemId = Convert.ToInt64(r["ItemId"]);
				return new AppointmentAttendee(
					new ItemUniqueId(Convert.ToInt64(r["RecurrenceAttendee_ID"]), Convert.ToInt64(r["RecurrenceAttendee_BOID"])),
					new ItemUniqueId(masterRecurrenceId, Activities.Objects.AppointmentRecurrence.Id), 
					new ItemUniqueId(itemId, portal.GetItemBOID(itemId)),
					Convert.ToString(r["RecurrenceAttendee_InvitationEmail"]),
					Convert.ToInt64(r["RecurrenceAttendee_InvitationStatus_Dimension_ID"]));
			}).ToList();

			sql =
				@"SELECT Recurrence_ID, Recurrence_Personnel_ID, Recurrence_InvitationEmail, Recurrence_InvitationStatus_Dimension_ID
FROM terpRecurrences 
WHERE Recurrence_Master_Recurrence_ID = " + masterRecurrenceId;
			var occurrences = portal.GetTable(sql).GetTableRows().Select(r =>
			{
				var personnelId = Convert.ToInt64(r["Recurrence_Personnel_ID"]);
				return new AppointmentAttendee(
					new ItemUniqueId(Convert.ToInt64(r["Recurrence_ID"]), Activities.Objects.AppointmentRecurrence.Id),
					new ItemUniqueId(masterRecurrenceId, Activities.Objects.AppointmentRecurrence.Id),
					new ItemUniqueId(personnelId, portal.GetItemBOID(personnelId)),
					Convert.ToString(r["Recurrence_InvitationEmail"]),
					Convert.ToInt64(r["Recurrence_InvitationStatus_Dimension_ID"])
					);
			}).ToList();

			return attendees.Union(occurrences).ToList();
		}

		/// <summary>
		/// Resolves to the master series in the same way as LoadAttendees.
		/// </summary>
		public IReadOnlyList<AppointmentResource> LoadResources()
		{
			var masterRecurrenceId = MasterRecurrenceId != 0 ? MasterRecurrenceId : ID;
			return LoadResources(Portal, masterRecurrenceId);
		}

		/// <summary>
		/// Each row becomes a resource entry parented to the master series and pointing at the
		/// resource item.
		/// </summary>
		public static IReadOnlyList<AppointmentResource> LoadResources(Portal portal, long masterRecurrenceId)
		{
			var sql =
				@"SELECT RecurrenceResource_ID, RecurrenceResource_Resource_ID
FROM terpRecurrenceResources
WHERE RecurrenceResource_Recurrence_ID = " + masterRecurrenceId;
			return portal.GetTable(sql).GetTableRows().Select(r => new AppointmentResource(
				new ItemUniqueId(r.AsInt64("RecurrenceResource_ID"), Activities.Objects.AppointmentRecurrenceResource.Id),
				new ItemUniqueId(masterRecurrenceId, Activities.Objects.AppointmentRecurrence.Id),
				new ItemUniqueId(r.AsInt64("RecurrenceResource_Resource_ID"), Activities.Objects.Resource.Id))).ToList();
		}
	}
}
