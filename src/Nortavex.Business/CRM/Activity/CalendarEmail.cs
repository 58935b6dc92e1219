using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using Nortavex;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents;
using Nortavex.Business.CRM.Documents;
using static Nortavex.Business.Constants;
using Nortavex.Business.EmailAccountInfos;
using Nortavex.Business.Recurrence;
using Nortavex.Controls;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity
{
	/// <summary>
	/// The Calendar Email
	/// </summary>
	public class CalendarEmail: Email, IAppointmentAttendeeEventSource
	{
		private const string PatternDescriptionPropertyName = "Runtime_RecurrencePatternDescription";

		/// <summary>
		/// Maps the generic recurrence property names used by RecurrenceFactory to the CalendarMail
		/// property that holds each value; the start date and start time both come from the one
		/// DtStart value.
		/// </summary>
		private readonly IDictionary<string, string> mapRecurrenceProperties = new Dictionary<string, string>
		{
			{ "Recurrence_DateStart", "CalendarMail_DtStart" },
			{ "Recurrence_TimeStart", "CalendarMail_DtStart" },
			{ "Recurrence_DateEnd", "CalendarMail_RecurrenceDateEnd" },
			{ "Recurrence_TimeEnd", "CalendarMail_DtEnd" },
			{ "Recurrence_NoEndDate", "CalendarMail_RecurrenceNoEndDate" },
			{ "Recurrence_EndAfter", "CalendarMail_RecurrenceEndAfter" },

			{ "Recurrence_Pattern_Dimension_ID", "CalendarMail_RecurrencePattern_Dimension_ID" },
			{ "Recurrence_Interval", "CalendarMail_RecurrenceInterval" },
			{ "Recurrence_WeekDayPattern", "CalendarMail_RecurrenceWeekDayPattern" },
			{ "Recurrence_Day", "CalendarMail_RecurrenceDay" },
			{ "Recurrence_Month_Dimension_ID", "CalendarMail_RecurrenceMonth_Dimension_ID" },
			{ "Recurrence_Day_Dimension_ID", "CalendarMail_RecurrenceDay_Dimension_ID" },
			{ "Recurrence_WeekDay_Dimension_ID", "CalendarMail_RecurrenceWeekDay_Dimension_ID" }
		};

		private readonly Lazy<IRecurrenceTranslationService> recurrenceTranslationService =
			new Lazy<IRecurrenceTranslationService>(() => ContainerFactory.GetItem<IRecurrenceTranslationService>());

		/// <summary>
		/// Gets item's iCalendar UID
		/// </summary>
		public string ICalUid
		{
			get
			{
				return this.Properties[CommonProperties.Optional.CalendarMail_UID].ValueAsString;
			}
		}

		/// <summary>
		/// Gets or sets calendar activity recurrence pattern.
		/// </summary>
		public Recurrence.Recurrence RecurrencePattern
		{
			get
			{
				// A mail with no pattern type is a single meeting; this null is what
				// ProcessCalendarMail uses to choose between appointment and recurrence handling.
				if (this.Properties[CommonProperties.Optional.CalendarMail_RecurrencePattern_Dimension_ID].IsEmpty)
				{
					return null;
				}

				return RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties);
			}

			set
			{
				this.Properties[CommonProperties.Optional.CalendarMail_RecurrencePattern_Dimension_ID].Value =
					RecurrenceFactory.ConverPatternTypeToGuid(value.PatternType);

				this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceInterval].Value = value.Interval;

				switch (value)
				{
					case WeeklyRecurrence weeklyRecurrence:
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceWeekDayPattern].Value =
							weeklyRecurrence.DaysOfTheWeek.ToPrimeDataValue();
						break;
					case MonthlyRecurrence monthlyRecurrence:
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDay].Value =
							monthlyRecurrence.Day;
						break;
					case RelativeMonthlyRecurrence relativeMonthlyRecurrence:
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDay_Dimension_ID].Value =
							RecurrenceFactory.ConverDayChoiceToGuid(relativeMonthlyRecurrence.DayChoice);
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceWeekDay_Dimension_ID].Value =
							RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeMonthlyRecurrence.WeekdayChoice);
						break;
					case YearlyRecurrence yearlyRecurrence:
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDay].Value =
							yearlyRecurrence.Day;
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceMonth_Dimension_ID].Value =
							RecurrenceFactory.ConverMonthToGuid(yearlyRecurrence.Month);
						break;
					case RelativeYearlyRecurrence relativeYearlyRecurrence:
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceMonth_Dimension_ID].Value =
							RecurrenceFactory.ConverMonthToGuid(relativeYearlyRecurrence.Month);
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDay_Dimension_ID].Value =
							RecurrenceFactory.ConverDayChoiceToGuid(relativeYearlyRecurrence.DayChoice);
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceWeekDay_Dimension_ID].Value =
							RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeYearlyRecurrence.WeekdayChoice);
						break;
				}

				this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceNoEndDate].Value =
					value.NoEndDate;

				// With no end date, both end limits are cleared so that stale values cannot change
				// the pattern read back below.
				if (value.NoEndDate)
				{
					this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDateEnd].Value = null;
					this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceEndAfter].Value = null;
				}
				else
				{
					if (value.EffectiveNumberOfOccurrences.HasValue)
					{
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceEndAfter].Value =
							value.EffectiveNumberOfOccurrences.Value;
					}

					if (value.EffectiveEndDate.HasValue)
					{
						this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceDateEnd].Value =
							value.EffectiveEndDate.Value;
					}
				}

				// Re-read the pattern from the properties just written and compare it with the
				// assigned value, so a pattern that the property layout cannot hold fails here
				// rather than being silently saved in altered form.
				var parsedRecurrencePattern = RecurrenceFactory.CreateRecurrence(this, mapRecurrenceProperties);
				var recurrenceDiffs = value.GetDifferences(parsedRecurrencePattern);
				if (recurrenceDiffs != RecurrenceDifferences.None)
				{
					throw new InvalidOperationException(
						$"Assigned recurrence is different from the value: {recurrenceDiffs}");
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether this item should be encrypted.
		/// </summary>
		/// <value>
		/// <c>true</c> if encryption is required; otherwise, 
		/// <c>false</c>.
		/// </value>
		public override bool ShouldEncrypt
		{
			// Calendar mails are never encrypted or signed, and the setters ignore any value
			// given.
			get { return false; }
			set { }
		}

		/// <summary>
		/// Gets or sets a value indicating whether this item should be signed.
		/// </summary>
		/// <value>
		///   <c>true</c> if this item should signed with S/MIME; otherwise, <c>false</c>.
		/// </value>
		public override bool ShouldSign
		{
			get { return false; }
			set { }
		}

		/// <summary>
		/// called when an item is created. Not called when an item is instantiated
		/// In Interactive mode, all the item properties are loaded, otherwise no properties are loaded
		/// </summary>
		protected override void OnCreate()
		{
			base.OnCreate();

			var propertyInfo = this.Properties.Add(
				PatternDescriptionPropertyName,
				BusinessProperty.BusinessPropertyDataTypeEnum.tString,
				true);

			// The description is only shown in the form and is never stored.
			propertyInfo.MustNotSave = true;
		
			// The text is only built in interactive mode, because outside it no properties are
			// loaded on create.
			if (this.Application.Interactive)
			{
				var recurrencePattern = this.RecurrencePattern;
				if (recurrencePattern != null)
				{
					this.Properties[PatternDescriptionPropertyName].ManagedValue =
						this.recurrenceTranslationService.Value.GetText(recurrencePattern);
				}
			}
		}

		#region Callable Actions

		/// <summary>
		/// Accept to be in or organize the meeting
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void Accept()
		{
			var comment = Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
			// A null comment means the input box was cancelled, so nothing is processed; an empty
			// comment still goes through.
			if (comment == null)
			{
				return;
			}

			ProcessCalendarMail(CalendarInvitationParticipantStatus.Accepted, comment);
		}

		/// <summary>
		/// Mark as tentative
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void Tentative()
		{
			var comment = Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
			if (comment == null)
			{
				return;
			}

			ProcessCalendarMail(CalendarInvitationParticipantStatus.Tentative, comment);
		}

		/// <summary>
		/// Declines for the meeting
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void Reject()
		{
			var comment = Application.InputTextBox(this, "Comment", "Prime", "msgbox2");
			if (comment == null)
			{
				return;
			}

			ProcessCalendarMail(CalendarInvitationParticipantStatus.Declined, comment);
		}

		/// <summary>
		/// Removes the appointment from the calendar.
		/// </summary>
		[CallableAction(CallableActionMode.None)]
		public void RemoveFromCalendar()
		{
			string iCalUid = this.ICalUid;
			var appointment = new AppointmentFinderService(this.Portal).FindAppointmentByEmployeeId(
				this.Portal.User.ID, iCalUid);

			// Id 0 means the finder returned no stored appointment, so there is nothing to delete.
			if (appointment != null && appointment.UniqueId.Id != 0)
			{
				var appointmentItem = this.OpenItem(appointment.UniqueId.Id, BusinessItem.OpenStyle.OpenForWrite);
				appointmentItem.Delete();
				// The mail is saved before being deleted, as in ProcessCalendarMail.
				this.Save();
				this.Delete();
			}
			else
			{
				this.ShowInformation<IInteractive>("Appointment.InvitationAppointmentNotFound", "Appointment.InvitationAppointmentNotFoundTitle", true, null);
			}
		}

		/// <summary>
		/// Adds an action to the menu.
		/// </summary>
		/// <param name="sharedactions">The shared actions.</param>
		/// <param name="ItemID">The item identifier.</param>
		/// <param name="boi">The BusinessObjectInfo.</param>
		public static void OnAddActionsMenu(SharedActions sharedactions, long ItemID, BusinessObjectInfo boi)
		{
			if (sharedactions.MenuItem.get_KeyExists(StringConstants.MenuKeys.RemoveFromCalendarAction))
			{
				var menuItem = sharedactions.MenuItem.get_Item(StringConstants.MenuKeys.RemoveFromCalendarAction);
				string iCalUid = null;

				var calendarMail = sharedactions.CallingObject as CalendarEmail;
				if (calendarMail != null)
				{
					iCalUid = calendarMail.ICalUid;
				}
				else if (sharedactions.CallingObject is TreeGrid)
				{
					var treeGrid = (TreeGrid) sharedactions.CallingObject;
					var rowIndex = treeGrid.InnerTable.GetRowIndex(ItemID, treeGrid.IDColumn);
					if (rowIndex >= 0 && treeGrid.InnerTable.Columns[CommonProperties.CalendarMail_UID])
					{
						iCalUid = treeGrid.InnerTable.GetValueAsString(rowIndex, CommonProperties.CalendarMail_UID);
					}
				}

				// The remove action is kept only when the UID parses for this portal and the
				// appointment has no master appointment; occurrences of a series and unparsable
				// UIDs lose the menu entry.
				var uuid = CalendarUid.Parse(boi.Portal.GUID, iCalUid);
				if (uuid == null || uuid.MasterAppointmentId != 0)
				{
					menuItem.Remove();
				}
			}
		}

		/// <summary>
		/// Process received calendar email.
		/// </summary>
		/// <param name="partStatus">The new participation status.</param>
		/// <param name="customText">Email would be sent to meeting organizer if <paramref name="partStatus"/> is <see cref="CalendarInvitationParticipantStatus.Declined"/>.
		/// Parameter value could be {null}.</param>
		private void ProcessCalendarMail(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			try
			{
				if (this.RecurrencePattern != null)
				{
					ProcessRecurrence(partStatus, customText);
				}
				else
				{
					ProcessAppoinment(partStatus, customText);
				}

				// Once an invitation has been processed, the mail is saved and then deleted; any
				// failure above skips both, so the mail stays in place and the error is shown to
				// the user.
				this.Save();
				this.Delete();
			}
			catch (Exception ex)
			{
				this.ShowInformation<IInteractive>(ex.Message, "Error", true, null);
			}
		}

		/// <summary>
		/// Processes appointment invitation. 
		/// </summary>
		/// <param name="partStatus">The participation status.</param>
		/// <param name="customText"> Email would be sent to meeting organizer if <paramref name="partStatus"/> is <see cref="CalendarInvitationParticipantStatus.Declined"/>.
		/// Parameter value could be {null}.</param>
		public void ProcessAppoinment(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			AppointmentAttendee existingAttendee;
			// A mail with a RecurrenceId refers to one occurrence of a series; it is resolved
			// through the series, not by a plain UID lookup.
			if (!this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceId].IsEmpty)
			{
				//occurrence, attendee appointment should already exist by now or be created for this occurrence
				existingAttendee = GetOrCreateOccurrenceAttendee();
			}
			else
			{
				existingAttendee = new AppointmentFinderService(this.Portal)
					.FindAppointmentByEmployeeId(this.Portal.User.ID, ICalUid);
				// No single appointment was found, but a recurrence with the same UID means the
				// mail is an occurrence that lacks its RecurrenceId; processing it as a standalone
				// invitation would create a duplicate, so it fails.
				if (existingAttendee == null)
				{
					var recurrence = new AppointmentFinderService(this.Portal)
						.FindRecurrenceByEmployeeId(this.Portal.User.ID, ICalUid);
					if (recurrence != null)
					{
						throw new InvalidOperationException(
							$"Found recurrence [{recurrence.UniqueId.Id}] by iCalUid [{ICalUid}]. Calendar mail refers to an occurrence but has no [CalendarMail_RecurrenceId]");
					}
				}
			}

			if (existingAttendee == null)
			{
				tsCalendar.Information($"Appointment not found for UID {ICalUid}. Processing as an invitation to an external appointment");

				// Current user may be not an attendee of this appointment
				if (partStatus == CalendarInvitationParticipantStatus.Declined)
				{
					// no need to accept/decline it if the current user is not an attendee.
					QueueAttendeeDeclinedMeetingResponse(customText);
					return;
				}

				CreateAppointment(partStatus, customText);
				return;
			}

			// A found attendee with an empty id cannot be opened for edit.
			if (existingAttendee.UniqueId.IsEmpty)
			{
				throw new InvalidOperationException($"Appointment not found for UID {ICalUid}");
			}

			// it should be enough to open Appointment item, since its AttendeeEntity and 
			// RecipientEntity tables have Related_ID and Appointment_ID as PK
			Appointment jsonApp = this.OpenTypedItem<Appointment>(existingAttendee.UniqueId.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// Only the user's own attendee copy may be changed here; the organizer's
				// appointment must not be edited from an invitation.
				if (!jsonApp.IsAttendeeAppointment)
				{
					throw new InvalidOperationException($"Appointment {jsonApp.ID} is not an attendee appointment");
				}

				var dtStart = this.Properties[CommonProperties.Optional.CalendarMail_DtStart].ValueAsDateTime;
				var dtEnd = this.Properties[CommonProperties.Optional.CalendarMail_DtEnd].ValueAsDateTime;
				var isAllDay = this.Properties[CommonProperties.Optional.CalendarMail_IsAllDay].ValueAsBoolean;

				// In most cases this should be caught by IsAllDay
				if (dtStart.TimeOfDay != TimeSpan.Zero || dtEnd.TimeOfDay != TimeSpan.Zero)
				{
					isAllDay = false;
				}

				jsonApp.UpdateAttendeeAppointmentDates(dtStart, dtEnd, isAllDay);
				jsonApp.UpdateInvitationStatus(partStatus, customText);
				jsonApp.SaveAndClose();
			}
			catch (Exception exception)
			{
				tsCalendar.Error(exception, "Failed to create appointment or update the appointment invitation status");
				throw;
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(jsonApp);
			}
		}

		public void ProcessRecurrence(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			var existingAttendee = new AppointmentFinderService(this.Portal)
				.FindRecurrenceByEmployeeId(this.Portal.User.ID, ICalUid);

			if (existingAttendee == null)
			{
				tsCalendar.Information($"Recurrence not found for UID {ICalUid}. Processing as an invitation to an external recurrence");

				// Current user may be not an attendee of this appointment
				if (partStatus == CalendarInvitationParticipantStatus.Declined)
				{
					// no need to accept/decline it if the current user is not an attendee.
					QueueAttendeeDeclinedMeetingResponse(customText);
					return;
				}

				CreateRecurrence(partStatus, customText);
				return;
			}

			if (existingAttendee.UniqueId.IsEmpty)
			{
				throw new InvalidOperationException($"Recurrence not found for UID {ICalUid}");
			}

			// it should be enough to open Recurrence item, since its AttendeeEntity and 
			// RecipientEntity tables have Related_ID and Recurrence_ID as PK
			var recurrenceAppointment = this.OpenTypedItem<RecurrenceAppointment>(existingAttendee.UniqueId.Id, existingAttendee.UniqueId.Boid, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				if (!recurrenceAppointment.IsAttendeeRecurrence)
				{
					throw new InvalidOperationException(
						$"Recurrence {recurrenceAppointment.ID} is not an attendee recurrence");
				}

				// Any difference between the invitation pattern and the stored attendee recurrence
				// means the stored one is out of date; a standalone recurrence is rebuilt from the
				// mail, but one tied to a master recurrence must not drift, so that case fails
				// instead.
				var recurrenceDiff = this.RecurrencePattern.GetDifferences(recurrenceAppointment.RecurrencePattern);
				if (recurrenceDiff != RecurrenceDifferences.None)
				{
					// if patterns are different, it is possible that this appointment is
					// changed and tracking event about it wasn't received. Due to this
					// the best solution is to delete our appointment and create a new one
					// based on the recieved data
					if (recurrenceAppointment.MasterRecurrenceId != 0)
					{
						throw new InvalidOperationException(
							$"Calendar invitation pattern differs from the existing recurrence [{recurrenceDiff}]. Attendee recurrence [{recurrenceAppointment.ID}] should be in sync with master recurrence");
					}

					// The old recurrence is deleted before the new one is created, so the user
					// never holds two recurrences with the same iCalendar UID.
					recurrenceAppointment.Delete();
					CreateRecurrence(partStatus, customText);
				}
				else
				{
					recurrenceAppointment.UpdateInvitationStatus(partStatus, customText);
					recurrenceAppointment.SaveAndClose();
				}
			}
			catch (Exception exception)
			{
				tsCalendar.Error(exception, "Failed to create appointment or update the appointment invitation status");
				throw;
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(recurrenceAppointment);	
			}
		}

		/// <summary>
		/// Creates the JSON appointment based on CalendarMail item.
		/// </summary>
		/// <param name="partStatus">The participation status.</param>
		/// <param name="customText"> Email would be sent to meeting organizer if <paramref name="partStatus"/> is <see cref="CalendarInvitationParticipantStatus.Declined"/>.
		/// Parameter value could be {null}.</param>
		private void CreateAppointment(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			Appointment appointment = (Appointment)this.CreateItem(Constants.Activities.Objects.Appointment.Guid, false);

			appointment.Properties[TokenProperties.Activity.Location].Value = 
				this.Properties[CommonProperties.CalendarMail_Location].Value;
			appointment.Properties[TokenProperties.Activity.IsAllDay].Value =
				this.Properties[CommonProperties.CalendarMail_IsAllDay].Value;
			appointment.Properties[TokenProperties.Activity.DateStart].Value =
				this.Properties[CommonProperties.CalendarMail_DtStart].Value;
			appointment.Properties[TokenProperties.Activity.DateEnd].Value =
				this.Properties[CommonProperties.CalendarMail_DtEnd].Value;

			appointment.Properties[TokenProperties.Activity.Subject].Value =
				this.Properties[TokenProperties.Activity.Subject].Value;
			appointment.Properties[TokenProperties.Activity.Remarks].Value =
				Nortavex.Controls.FormattedTextConverter.ConvertHtmlToRtf(this.Properties[TokenProperties.Activity.Remarks].ValueAsString, this.Pictures);

			//enumerations, activity type and icon must be set based on conditions
			appointment.Properties[TokenProperties.Activity.AssignedTo_Personnel_ID].Value = this.Portal.User.ID;
			appointment.Properties[TokenProperties.Activity.CreatedAsParticipant].Value = true;

			appointment.Properties[CommonProperties.CalendarActivity_CalendarUID].Value = ICalUid;
			appointment.Properties[CommonProperties.CalendarActivity_OrganizerName].Value =
				this.Properties[CommonProperties.CalendarMail_Organizer].Value;
			appointment.Properties[CommonProperties.CalendarActivity_OrganizerEmail].Value =
				this.Properties[TokenProperties.Activity.From].ValueAsString;
			appointment.UpdateInvitationStatus(partStatus, customText);
			// The appointment and its attachments go into one transactional script, so either both
			// are stored or neither is.
			using (var dbs = this.Portal.CreateTransactionalDBScript())
			{
				appointment.SaveAndCloseToDBScript(dbs, false);
				// This runs after SaveAndCloseToDBScript so that the appointment's UniqueId is
				// available for linking the attachments.
				CopyAttachmentsToDBScript(dbs, appointment.UniqueId);
				dbs.Execute();
			}
		}

		/// <summary>
		/// Creates the JSON recurrence based on CalendarMail item.
		/// </summary>
		/// <param name="partStatus">The participation status.</param>
		/// <param name="customText"> Email would be sent to meeting organizer if <paramref name="partStatus"/> is <see cref="CalendarInvitationParticipantStatus.Declined"/>.
		/// Parameter value could be {null}.</param>
		private void CreateRecurrence(CalendarInvitationParticipantStatus partStatus, string customText)
		{
			RecurrenceAppointment recurrence =
				(RecurrenceAppointment)CreateItem(Constants.Activities.Objects.AppointmentRecurrence.Guid, false);

			//all calculated on the pattern Load event
			recurrence.RecurrencePattern = RecurrencePattern;

			recurrence.Properties[CommonProperties.Recurrence_Location].Value =
				this.Properties[CommonProperties.CalendarMail_Location].Value;
			recurrence.Properties[CommonProperties.Recurrence_IsAllDay].Value =
				this.Properties[CommonProperties.CalendarMail_IsAllDay].Value;

			recurrence.Properties[CommonProperties.Recurrence_Subject].Value =
				this.Properties[TokenProperties.Activity.Subject].Value;

			recurrence.Properties[CommonProperties.Recurrence_Remarks].Value =
				Nortavex.Controls.FormattedTextConverter.ConvertHtmlToRtf(
					this.Properties[TokenProperties.Activity.Remarks].ValueAsString, this.Pictures);

			recurrence.Properties[CommonProperties.Recurrence_Personnel_ID].Value = this.Portal.User.ID;
			recurrence.Properties[CommonProperties.Recurrence_CreatedAsParticipant].Value = true;

			recurrence.Properties["Recurrence_CalendarUID"].Value = ICalUid;
			recurrence.Properties["Recurrence_OrganizerName"].Value =
				this.Properties[CommonProperties.CalendarMail_Organizer].Value;
			recurrence.Properties["Recurrence_OrganizerEmail"].Value =
				this.Properties[TokenProperties.Activity.From].ValueAsString;
			recurrence.UpdateInvitationStatus(partStatus, customText);
			recurrence.SaveAndClose();
		}

		/// <summary>
		/// Gets appointment attendee with the same iCalUid as the calendar mail.
		/// If not attendee exist for recurrence find the recurrence by iCalendarUID 
		/// create a recurrence exclusion
		/// </summary>
		/// <returns></returns>
		private AppointmentAttendee GetOrCreateOccurrenceAttendee()
		{
			var recurrenceAttendee = new AppointmentFinderService(this.Portal)
				.FindRecurrenceByEmployeeId(this.Portal.User.ID, ICalUid);

			if (recurrenceAttendee == null)
			{
				tsCalendar.Information($"Recurrence not found for UID {ICalUid}. Calendar email refers to an occurrence of an external recurrence");
				return null;
			}

			// The occurrence is opened or created on the master series, which is why
			// MasterUniqueId is used, not the attendee's own id.
			RecurrenceAppointment recurrence = this.Portal.OpenTypedItem<RecurrenceAppointment>(
				recurrenceAttendee.MasterUniqueId.Id, recurrenceAttendee.MasterUniqueId.Boid,
				BusinessItem.OpenStyle.Normal);
			try
			{
				var occurrenceId = this.Properties[CommonProperties.CalendarMail_RecurrenceId].ValueAsDateTime;

				Appointment appointment = recurrence.OpenOccurrenceItem(occurrenceId);
				try
				{
					if (appointment == null)
					{
						// A missing occurrence is created from the date part of the RecurrenceId
						// and saved at once, so that its attendees exist for the lookup below.
						appointment = recurrence.CreateOccurrenceItem(occurrenceId.Date);
						if (!appointment.Save())
						{
							throw new InvalidOperationException(
								$"Failed to save master appointment for recurrence {recurrence} on {occurrenceId:d}");
						}
					}

					// Single throws unless the current user appears exactly once among the
					// occurrence attendees.
					return appointment.Attendees.Single(x => x.RelatedItemUniqueId.Id == this.Portal.User.ID);
				}
				finally
				{
					// The item is closed before the attendee it yields is used by the caller, so
					// only the attendee's ids are relied on afterwards.
					BusinessItem.CloseItemIfOpen(appointment);
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(recurrence);
			}
		}

		private void QueueAttendeeDeclinedMeetingResponse(string customText)
		{
			// creates an attendee to send a customized meeting response.
			// This is a virtual attendee with only Email populated.
			using (var dbs = this.Portal.CreateTransactionalDBScript())
			{
				var provider = new EmailAccountInfoProvider(Portal, EmailFormat.Html, EmailPurpose.ForwardAndReply, null,
					this.AssigneeUniqueId);
				// The reply sender is chosen from the addresses the invitation was sent to, so the
				// decline goes out from the address that received it.
				var email = provider.GetReplySender(EMailIntegration.SplitEmailAddresses(this.Properties[TokenProperties.Activity.To].ValueAsString, false));
				// Both the appointment and master ids are empty, so this attendee exists only to
				// carry the reply address and the declined status.
				var attendee = new AppointmentAttendee(
					ItemUniqueId.Empty,
					ItemUniqueId.Empty,
					new ItemUniqueId(this.Properties[TokenProperties.Activity.AssignedTo_Personnel_ID].ValueAsInt64, Organization.Objects.Employee.Id),
					email,
					Constants.Activities.Dimensions.AppointmentInvitationStatusDeclined.Id);

				var attendeeEventAppointmentData = AttendeeEventAppointmentData.Create(this, ContainerFactory.GetItem<ITimeService>());

				var attendeeEvent = new QueueMeetingResponseCommand
				{
					Attendee = attendee,
					ICalUid = ICalUid,
					ParticipationStatus = CalendarInvitationParticipantStatus.Declined,
					AppointmentData = attendeeEventAppointmentData,
					CustomText = customText
				};

				ContainerFactory.GetItem<IQueueMeetingMessageStorage>().AddCommand(dbs, attendeeEvent);
				dbs.Execute();
			}
		}

		#endregion


		#region IAppointmentAttendeeEventSource

		string IAppointmentAttendeeEventSource.Subject => this.Properties[CommonProperties.CalendarMail_Summary].ValueAsString;

		string IAppointmentAttendeeEventSource.Location => this.Properties[CommonProperties.CalendarMail_Location].ValueAsString;

		DateTime IAppointmentAttendeeEventSource.StartDate => this.Properties[CommonProperties.Optional.CalendarMail_DtStart].ValueAsDateTime;

		DateTime IAppointmentAttendeeEventSource.EndDate => this.Properties[CommonProperties.Optional.CalendarMail_DtEnd].ValueAsDateTime;

		bool IAppointmentAttendeeEventSource.IsAllDay => this.Properties[CommonProperties.Optional.CalendarMail_IsAllDay].ValueAsBoolean;

		bool IAppointmentAttendeeEventSource.IsOccurrence => !this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceId].IsEmpty; 

		/// <summary>
		/// A calendar mail never counts as a recurrence exception, even when it refers to one
		/// occurrence.
		/// </summary>
		bool IAppointmentAttendeeEventSource.IsRecurrenceException => false; 

		DateTime IAppointmentAttendeeEventSource.OriginalStartDate => this.Properties[CommonProperties.Optional.CalendarMail_RecurrenceId].ValueAsDateTime; 

		AppointmentOrganizer IAppointmentAttendeeEventSource.Organizer => 
			new AppointmentOrganizer(this.Properties[CommonProperties.Optional.CalendarMail_Organizer].ValueAsString, GetMailAddress(this.Properties[TokenProperties.Activity.From].ValueAsString));

		bool IAppointmentAttendeeEventSource.AffectsExistingAttendees => true;

		bool IAppointmentAttendeeEventSource.IsPublic => this.Properties["Activity_Private_Dimension_ID"].ValueAsInt64 == Constants.Common.Dimensions.SecurityPublic.Id; 

		#endregion

		/// <summary>
		/// copying attachments from email attachments to appointment attachments.
		/// </summary>
		/// <param name="dbs">Database script the attachments are added to.</param>
		/// <param name="appointmentUniqueId">The UID of item to copy attachments to.</param>
		private void CopyAttachmentsToDBScript(DBScript dbs, ItemUniqueId appointmentUniqueId)
		{
			this.Attachments.Fill();
			if (this.Attachments.Count == 0)
			{
				return;
			}

			var documentService = ContainerFactory.GetItem<IDocumentService>();
			// Each mail gets its own temp folder keyed by its GUID, so attachments from different
			// mails never share or overwrite files; the whole folder is removed afterwards.
			var path = Path.Combine(this.Portal.TempPath, @"CopyAttachements\" + this.GUID + @"\");
			try
			{
				Directory.CreateDirectory(path);
				var fullBasePath = Path.GetFullPath(path);
				for (var i = 0; i < this.Attachments.Count; i++)
				{
					//the content of the ics in the email adds the alarms and other info
					//the attached ics should not be added as an attachment
					var attachment = this.Attachments[i];
					if (string.Equals(
						".ics",
						attachment.Extension,
						StringComparison.InvariantCultureIgnoreCase))
					{
						continue;
					}

					// Path.GetFileName drops any directory part in the attachment name, so the
					// copy lands directly in the temp folder.
					string attachFile = Path.Combine(path, Path.GetFileName(attachment.Name + attachment.Extension));
					// A name that still resolves outside the temp folder, or that resolves to the
					// folder itself (an empty name and extension), is skipped with a warning
					// instead of being written.
					if (!Path.GetFullPath(attachFile).StartsWith(fullBasePath, StringComparison.OrdinalIgnoreCase) ||
						string.Equals(Path.GetFullPath(attachFile).TrimEnd(Path.DirectorySeparatorChar),
							fullBasePath.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
					{
						tsCalendar.Warning($"Attachment [{attachment.Name}{attachment.Extension}] has no valid file name and is not copied");
						continue;
					}

					this.Attachments[i].SaveCopyAs(attachFile);
					// The copy is reset to normal attributes, so a read-only flag carried over
					// from the attachment does not stop the later recursive delete.
					File.SetAttributes(attachFile, FileAttributes.Normal);
					documentService.CreateAttachment(dbs, new CreateAttachmentParameters(appointmentUniqueId, attachFile));
				}
			}
			finally
			{
				// Cleanup failures are swallowed so that a locked temp file cannot undo
				// attachments already added to the database script.
				try
				{
					Directory.Delete(path, true);
				}
				catch
				{
					//Nothing to do if the folder cannot be deleted
				}
			}
		}

		/// <summary>
		/// Save current businessitem to targeted DBScript
		/// </summary>
		/// <param name="dbs">Target DBScript</param>
		/// <param name="propertyResolver">null or specific values for properties indentified by their name</param>
		protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
		{
			base.OnSaveInternal(dbs, propertyResolver);

			var icon = this.Properties[CommonProperties.Activity.Icon_Dimension_ID];
			var iconId = icon.ValueAsInt64;
			// ID 0 together with the inbox icon means an incoming mail being saved for the first
			// time, so a reply updates the attendee status only once.
			if (this.ID == 0 && 
				iconId == Constants.Activities.Dimensions.EmailIconInbox.Id)
			{
				UpdateInvitationStatusByReplyToDBScript(dbs);
			}

			// The recipient check only applies when To has changed on a draft or outbox mail;
			// received mails may list several recipients.
			if (this.Properties[TokenProperties.Activity.To].HasChanged)
			{
				if (iconId == Constants.Activities.Dimensions.EmailIconDraft.Id ||
					iconId == Constants.Activities.Dimensions.EmailIconOutbox.Id)
				{
					var toValue = this.Properties[TokenProperties.Activity.To].ValueAsString;
					// Recipients are separated by semicolons, so "a@x;b@x" splits into 2 parts and
					// is rejected.
					if (!String.IsNullOrEmpty(toValue) &&
						toValue.Split(new[] {';'}).Length > 1)
					{
						throw new InvalidOperationException("Calendar email cannot have multiple recipients: " +
															toValue);
					}
				}
			}
		}

		/// <summary>
		/// Update invitation status of attendee based on reply to/from email address and iCalendarUID.
		/// </summary>
		/// <param name="dbs">The DBScript.</param>
		private void UpdateInvitationStatusByReplyToDBScript(DBScript dbs)
		{
			try
			{
				// Only iCalendar REPLY messages carry an attendee's answer; every other method is
				// ignored.
				if (!string.Equals(this.Properties["CalendarMail_Method"].ValueAsString,
						 CalendarInvitationMethod.Reply.ToMethodString(), StringComparison.InvariantCultureIgnoreCase))
				{
					return;
				}

				string fromEmail = this.Properties[TokenProperties.Activity.From].ValueAsString;
				var existingAttendee = new AppointmentFinderService(this.Portal).FindAttendeeByReply(fromEmail, ICalUid);
				if (existingAttendee == null)
				{
					tsCalendar.Warning($"Failed to find appointment for email [{fromEmail}] and uid [{ICalUid}]. Invitation status is not updated");
					return;
				}

				// Ignore replies for appointments attendee 
				if (existingAttendee.RelatedItemUniqueId.Boid == Organization.Objects.Employee.Id)
				{
					return;
				}

 				if (existingAttendee.UniqueId.Id != 0)
				{
					BusinessItem appointment = null;
					try
					{
						appointment = Portal.CurrentInstance.OpenItem(existingAttendee.UniqueId.Id,
							BusinessItem.OpenStyle.OpenForWrite);

						var partStatus = CalendarInvitationEnumerationExtensions.ParseParticipantStatus(this.Properties["CalendarMail_PartStat"].ValueAsString);

						appointment.Properties[CommonProperties.Optional.CalendarActivity_InvitationStatus_Dimension_ID].ManagedValue =
							partStatus.ToGuid();

						// The status change joins the caller's save script, so it is committed
						// together with the mail.
						appointment.SaveAndCloseToDBScript(dbs, false);
					}
					finally
					{
						BusinessItem.CloseItemIfOpen(appointment);
					}
				}
			}
			catch (Exception ex)
			{
				tsCalendar.Error(ex, "Failed to update status of an invitation for an external participant");
			}
		}

		/// <summary>
		/// Converts the CalendarEmail to bytes for transmitting to EMailAccount.
		/// </summary>
		/// <returns>
		/// A byte array for transmitting to EMailAccount.
		/// </returns>
		protected override byte[] ConvertToBytes()
		{
			var converter = ContainerFactory.GetItem<IEmailConverter>();
			// Calendar mails are always sent with the iCalendar part attached.
			converter.AddiCalAttachment = true;
			return converter.ConvertToBytes(this);
		}

		/// <summary>
		/// Returs whether the email can be encrypted
		/// </summary>
		/// <returns></returns>
		public override bool CanBeSetEncrypted()
		{
			return false;
		}

		private static readonly TraceSource tsCalendar = new TraceSource("Connectivity.Calendar");
	}
}
