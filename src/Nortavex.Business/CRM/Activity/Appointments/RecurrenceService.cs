/*
 * Writes a recurring appointment series into a DBScript. A master recurrence item is built from an
 * appointment's properties and saved first. Each employee attendee then gets a recurrence copy
 * linked back to the master, other attendees and resources get their own rows, and one attendee
 * "created" event is queued for the whole series. The master is closed only after all of these.
 * The service can also end a series at a date, delete a series while keeping one occurrence, and
 * read back the per-employee recurrences of a master appointment's series.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
	public class RecurrenceService : IRecurrenceService
	{
		/// <summary>
		/// Doesn't include Runtime_TimeZone property.
		/// </summary>
		public readonly static List<(string, string)> AppointmentCreateProperties = new List<(string, string)>
		{
			("Recurrence_Priority_Dimension_ID", "Activity_Priority_Dimension_ID"),
			("Recurrence_Flag_Dimension_ID", "Activity_Flag_Dimension_ID"),
			("Recurrence_Account_ID", "Activity_Account_ID"),
			("Recurrence_AccountContact_ID", "Activity_AccountContact_ID"),
			("Recurrence_PersonnelContact_ID", "Activity_PersonnelContact_ID"),
			("Recurrence_Project_ID", "Activity_Project_ID"),
			("Recurrence_ProjectTask_ID", "Activity_ProjectTask_ID"),
			("Recurrence_ShowTimeAs_Dimension_ID", "Activity_ShowTimeAs_Dimension_ID"),
			("Recurrence_Private_Dimension_ID", "Activity_Private_Dimension_ID"),
			("Recurrence_Subject", "Activity_Subject"),
			("Recurrence_Location", "Activity_Location"),
			("Recurrence_Keywords", "Activity_Keywords"),
			("Recurrence_MeetingType_Dimension_ID", "Activity_MeetingType_Dimension_ID"),
			("Recurrence_Remarks", "Activity_Remarks"),
			("Recurrence_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),
			("Recurrence_AssignedFrom_Personnel_ID", "Activity_AssignedFrom_Personnel_ID"),
			("Recurrence_AssignedTo_Team_ID", "Activity_AssignedTo_Team_ID"),
			("Recurrence_CalendarUID", "CalendarActivity_CalendarUID"),
			("Recurrence_IsAllDay", "Activity_IsAllDay"),
		};

		private readonly Portal portal;
		private readonly IAppointmentAttendeeEventService attendeeEventService;

		public RecurrenceService(Portal portal, IAppointmentAttendeeEventService attendeeEventService)
		{
			this.portal = portal;
			this.attendeeEventService = attendeeEventService;
		}

		/// <summary>
		/// Rejects attendee appointments and mismatched master ids before building anything. The
		/// resulting series carries over the appointment's attendees and resources.
		/// </summary>
		public IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> Create(DBScript dbs, Appointment appointment, Nortavex.Business.Recurrence.Recurrence recurrencePattern)
		{
			AssertMasterAppointment(appointment);

			var recurrence = CreateRecurrenceItem(appointment, recurrencePattern);
			return Create(dbs, recurrence, appointment.Attendees, appointment.Resources);
		}

		public IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> Create(DBScript dbs, RecurrenceAppointment recurrence, IReadOnlyList<AppointmentAttendee> attendees, IReadOnlyList<AppointmentResource> resources)
		{
			// The master is saved before the attendee and resource items that point at its
			// UniqueId, and is closed only at the end. The returned list starts with the master
			// and its assignee, followed by one entry per employee attendee.
			recurrence.SaveToDBScript(dbs);

			var createdRecurrenceTos = CreateAttendees(dbs, recurrence, attendees);

			foreach (var resource in resources)
			{
				CreateRecurrenceResource(recurrence.UniqueId, resource).SaveAndCloseToDBScript(dbs);
			}

			recurrence.CloseToDBScript(dbs);

			return createdRecurrenceTos;
		}

		/// <summary>
		/// Returns the master pair plus one pair per employee attendee. External attendees are
		/// recorded only for the event. For example, two employees and one contact give three
		/// returned pairs and three queued attendees.
		/// </summary>
		private IReadOnlyList<(ItemUniqueId recurrence, ItemUniqueId to)> CreateAttendees(DBScript dbs, RecurrenceAppointment recurrence, IReadOnlyList<AppointmentAttendee> attendees)
		{
			var createdRecurrenceTos = new List<(ItemUniqueId recurrence, ItemUniqueId to)>
			{
				(recurrence.UniqueId, recurrence.AssigneeUniqueId)
			};

			var createdRecurrenceAttendees = new List<AppointmentAttendee>();

			foreach (var attendee in attendees)
			{
				// The Boid of the related item chooses the path. Employees get a full recurrence
				// copy. Any other type becomes an attendee row, which throws for types other than
				// account or contact unless the related id is empty.
				if (attendee.RelatedItemUniqueId.Boid == Constants.Organization.Objects.Employee.Id)
				{
					var employeeRecurrence = CreateEmployeeAttendeeRecurrence(recurrence, recurrence.UniqueId, recurrence.RecurrencePattern, attendee);
					employeeRecurrence.SaveAndCloseToDBScript(dbs);
					createdRecurrenceTos.Add((employeeRecurrence.UniqueId, attendee.RelatedItemUniqueId));
					// The event attendee uses the new item's UniqueId, so the queued event refers
					// to the rows just written rather than to the source attendee.
					createdRecurrenceAttendees.Add(new AppointmentAttendee(employeeRecurrence.UniqueId, recurrence.UniqueId, attendee.RelatedItemUniqueId, attendee.Email, attendee.InvitationStatusId));
				}
				else
				{
					var externalAttendee = CreateRecurrenceExternalAttendee(recurrence.Organizer, recurrence.UniqueId, attendee);
					externalAttendee.SaveAndCloseToDBScript(dbs);
					createdRecurrenceAttendees.Add(new AppointmentAttendee(externalAttendee.UniqueId, recurrence.UniqueId, attendee.RelatedItemUniqueId, attendee.Email, attendee.InvitationStatusId));
				}
			}

			// Queued once, after every attendee item is in the same script.
			attendeeEventService.QueueAppointmentCreatedToDBScript(dbs, recurrence, createdRecurrenceAttendees);

			return createdRecurrenceTos;
		}

		/// <summary>
		/// An appointmentId of 0 deletes the whole series. Any other value is passed as a custom
		/// delete setting naming the occurrence to keep.
		/// </summary>
		public void DeleteExceptAppointment(DBScript dbs, long recurrenceId, long appointmentId)
		{
			var deleteInfo = portal.CreateDeleteInfo();
			if (appointmentId != 0)
			{
				deleteInfo.set_CustomItem("deleteexceptoccurrenceid", appointmentId);
			}
			deleteInfo.DeleteItem(recurrenceId, Constants.Activities.Objects.AppointmentRecurrence.Id);
			portal.PerformDeleteInfo(deleteInfo, dbs);
		}

		public void Complete(DBScript dbs, long recurrenceId, DateTime endDate)
		{
			// Ends the series at endDate. A start date after endDate throws; for example, a series
			// starting on the 10th cannot be completed on the 5th. The finally block closes the
			// opened item even when an exception is thrown.
			var recurrence = portal.OpenTypedItem<RecurrenceAppointment>(recurrenceId, Constants.Activities.Objects.AppointmentRecurrence.Id);
			try
			{
				var recurrencePattern = recurrence.RecurrencePattern;
				if (recurrencePattern.StartDate > endDate)
				{
					throw new ArgumentException($"Cannot complete recurrence with start date {recurrencePattern.StartDate:d} on {endDate:d}");
				}

				recurrence.EndRecurrenceToDBScript(dbs, endDate);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(recurrence);
			}
		}

		public IReadOnlyList<(ItemUniqueId RecurrenceId, ItemUniqueId AttendeeRecurrenceId)> GetAttendeeRecurrences(Appointment appointment)
		{
			// Attendee appointments have no attendee recurrences of their own to report, so an
			// empty list is returned.
			if (appointment.IsAttendeeAppointment)
			{
				return Array.Empty<(ItemUniqueId, ItemUniqueId)>();
			}

			// Finds every recurrence whose master is this appointment's recurrence. Each row is
			// typed as an appointment recurrence id paired with an employee id, which matches the
			// pairs that CreateAttendees returns for employees.
			const string sqlFormat = @"SELECT Recurrence_ID, Recurrence_Personnel_ID
FROM terpRecurrences
WHERE Recurrence_Master_Recurrence_ID = {0}";
			var sql = string.Format(sqlFormat, appointment.RecurrenceId);

			return portal.GetTable(sql)
				.GetTableRows()
				.Select(r => (new ItemUniqueId(Convert.ToInt64(r["Recurrence_ID"]), Constants.Activities.Objects.AppointmentRecurrence.Id), new ItemUniqueId(Convert.ToInt64(r["Recurrence_Personnel_ID"]), Constants.Organization.Objects.Employee.Id)))
				.ToList();
		}

		/// <summary>
		/// Links a resource to the series through a ResolveID on the recurrence's UniqueId, plus
		/// the resource's plain id.
		/// </summary>
		private BusinessItem CreateRecurrenceResource(ItemUniqueId recurrenceUniqueId, AppointmentResource resource)
		{
			var item = portal.CreateItem(Constants.Activities.Objects.AppointmentRecurrenceResource.Guid);

			item.Properties["RecurrenceResource_Recurrence_ID"].ManagedValue = new ResolveID(recurrenceUniqueId);
			item.Properties["RecurrenceResource_Resource_ID"].ManagedValue = resource.ResouceUniqueId.Id;
			return item;
		}

		private BusinessItem CreateRecurrenceExternalAttendee(AppointmentOrganizer organizer, ItemUniqueId recurrenceUniqueId, AppointmentAttendee attendee)
		{
			var item = portal.CreateItem(Constants.Activities.Objects.AppointmentRecurrenceAttendee.Guid);

			item.Properties["RecurrenceAttendee_Recurrence_ID"].ManagedValue = new ResolveID(recurrenceUniqueId);

			// With an empty related id, only the invitation and organizer fields are set. For a
			// contact, the account id is looked up through the portal cache from the contact's
			// account field.
			if (!attendee.RelatedItemUniqueId.IsEmpty)
			{
				if (attendee.RelatedItemUniqueId.Boid == Constants.Accounts.Objects.Account.Id)
				{
					item.Properties["RecurrenceAttendee_Account_ID"].ManagedValue = attendee.RelatedItemUniqueId.Id;
				}
				else if (attendee.RelatedItemUniqueId.Boid == Constants.Accounts.Objects.Contact.Id)
				{
					item.Properties["RecurrenceAttendee_Account_ID"].ManagedValue = portal.Cache.GetItemID(attendee.RelatedItemUniqueId.Id, "[{AccountContact_Account_ID}]");
					item.Properties["RecurrenceAttendee_AccountContact_ID"].ManagedValue = attendee.RelatedItemUniqueId.Id;
				}
				else
				{
					throw new ArgumentException($"Unknown recurrence external attendee type {attendee.RelatedItemUniqueId}");
				}
			}

			item.Properties["RecurrenceAttendee_InvitationEmail"].ManagedValue = attendee.Email;
			// The attendee's own InvitationStatusId is not copied; the stored status always starts
			// as pending.
			item.Properties["RecurrenceAttendee_InvitationStatus_Dimension_ID"].ManagedValue = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;

			item.Properties["RecurrenceAttendee_OrganizerEmail"].ManagedValue = organizer.Email;
			item.Properties["RecurrenceAttendee_OrganizerName"].ManagedValue = organizer.Name;


			return item;
		}

		/// <summary>
		/// Starts from a copy of the master. It then points the copy at the master, assigns it to
		/// the attendee employee with the master's assignee as sender, and marks it as created as
		/// participant with a pending invitation.
		/// </summary>
		private RecurrenceAppointment CreateEmployeeAttendeeRecurrence(RecurrenceAppointment masterRecurrence, ItemUniqueId recurrenceUniqueId, Nortavex.Business.Recurrence.Recurrence recurrencePattern, AppointmentAttendee attendee)
		{
			var item = CreateRecurrenceItem(masterRecurrence, recurrencePattern);

			item.Properties["Recurrence_Master_Recurrence_ID"].Value = new ResolveID(recurrenceUniqueId);
			item.Properties["Recurrence_Personnel_ID"].Value = attendee.RelatedItemUniqueId.Id;
			item.Properties["Recurrence_AssignedFrom_Personnel_ID"].Value = masterRecurrence.AssigneeUniqueId.Id;

			item.Properties["Recurrence_CreatedAsParticipant"].ManagedValue = true;

			item.Properties["Recurrence_InvitationEmail"].ManagedValue = attendee.Email;
			item.Properties["Recurrence_InvitationStatus_Dimension_ID"].ManagedValue = Constants.Activities.Dimensions.AppointmentInvitationStatusPending.Id;

			return item;
		}

		/// <summary>
		/// Runtime_TimeZone is not in the copied list. The reminder is taken from
		/// Runtime_ReminderDuration, and only when Activity_DateReminder is set, so an appointment
		/// without a reminder leaves Recurrence_DateReminder untouched.
		/// </summary>
		private RecurrenceAppointment CreateRecurrenceItem(Appointment appointment, Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			var item = (RecurrenceAppointment)portal.CreateItem(Constants.Activities.Objects.AppointmentRecurrence.Guid);

			item.RecurrencePattern = recurrence;

			foreach (var property in AppointmentCreateProperties)
			{
				item.Properties[property.Item1].ManagedValue = appointment.Properties[property.Item2].Value;
			}

			if (!appointment.Properties["Activity_DateReminder"].IsEmpty)
			{
				item.Properties["Recurrence_DateReminder"].ManagedValue = appointment.Properties["Runtime_ReminderDuration"].Value;
			}

			item.Properties["Recurrence_OrganizerName"].ManagedValue = appointment.Organizer.Name;
			item.Properties["Recurrence_OrganizerEmail"].ManagedValue = appointment.Organizer.Email;

			return item;
		}

		/// <summary>
		/// Copies from a recurrence, not an appointment, so Item1 names are used on both sides.
		/// Here the reminder is copied unconditionally.
		/// </summary>
		private RecurrenceAppointment CreateRecurrenceItem(RecurrenceAppointment masterRecurrence, Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			var item = (RecurrenceAppointment)portal.CreateItem(Constants.Activities.Objects.AppointmentRecurrence.Guid);

			item.RecurrencePattern = recurrence;

			foreach (var property in AppointmentCreateProperties)
			{
				item.Properties[property.Item1].ManagedValue = masterRecurrence.Properties[property.Item1].Value;
			}

			item.Properties["Recurrence_DateReminder"].ManagedValue = masterRecurrence.Properties["Recurrence_DateReminder"].Value;

			item.Properties["Recurrence_OrganizerName"].ManagedValue = masterRecurrence.Properties["Recurrence_OrganizerName"].Value;
			item.Properties["Recurrence_OrganizerEmail"].ManagedValue = masterRecurrence.Properties["Recurrence_OrganizerEmail"].Value;

			return item;
		}

		private void AssertMasterAppointment(Appointment appointment)
		{
			if (appointment.IsAttendeeAppointment)
			{
				throw new InvalidOperationException("Recurrence cannot be changed from an attendee appointment");
			}

			// A new appointment (ID 0) or one without a master id passes. For example, ID 42 with
			// master 40 throws, while ID 42 with master 42 passes.
			if (appointment.ID != 0 && appointment.GetMasterItemID() != 0 && appointment.GetMasterItemID() != appointment.ID)
			{
				throw new InvalidOperationException($"An appointment is not an attendee appointment but has id {appointment.ID} different from master appointment {appointment.GetMasterItemID()}");
			}
		}
	}
}
