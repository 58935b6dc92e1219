/*
 * Turns parsed iCal events into appointment business items and queues them, with their dependent
 * rows, on a shared DBScript without executing it. Per event, Do normalises the end time, copies
 * event fields and ImportSettings ids onto a new appointment and saves it to the script. It then
 * adds relation, participant-copy, external-participant and resource rows that refer back to the
 * appointment through ResolveID on its UniqueId. Every created item is closed to the script in a
 * finally block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using iCal;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
	public class CreateStrategy : IStrategy
	{
		static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		private Portal portal;

		public CreateStrategy(Portal portal)
		{
			this.portal = portal;
		}

		/// <summary>
		/// Returns the number of events processed, or 0 when settings are null. The events sequence
		/// is enumerated twice, by the loop and by Count, and every settings collection must be
		/// non-null because the helpers iterate it directly.
		/// </summary>
		public int Do(DBScript dbs, IEnumerable<IEvent> calendarEvents, ImportSettings importSettings)
		{
			var size = 0;

			if (importSettings != null)
			{
				foreach (var calendarEvent in calendarEvents)
				{
					BusinessItem appointment = null;
					try
					{
						appointment = this.portal.CreateItem(Constants.Activities.Objects.Appointment.Guid, false);

						DateTime start = calendarEvent.Start.Local;
						DateTime end = calendarEvent.End.Local;

						// Handles an end exactly at midnight. Start and end both at 00:00 on
						// different days, such as an all-day event ending at next day's 00:00,
						// moves the end back one day. Both at 00:00 on the same day adds one
						// minute so the end follows the start. A non-midnight start such as 09:00
						// with a 00:00 end becomes 23:59 of the day before.
						if (end.TimeOfDay == TimeSpan.Zero)
						{
							if (start.TimeOfDay == TimeSpan.Zero)
							{
								if (end.Date != start.Date)
								{
									end = end.AddDays(-1);
								}
								else
								{
									end = end.AddMinutes(1);
								}
							}
							else
							{
								end = end.AddMinutes(-1);
							}
						}

						appointment.Properties["Activity_Subject"].Value = calendarEvent.Summary;
						appointment.Properties["Activity_DateStart"].Value = start;
						appointment.Properties["Activity_DateEnd"].Value = end;
						appointment.Properties["Activity_Location"].Value = calendarEvent.Location;
						appointment.Properties["Activity_Remarks"].Value = calendarEvent.Description;
						appointment.Properties["Activity_Account_ID"].Value = importSettings.Account;
						appointment.Properties["Activity_AccountContact_ID"].Value = importSettings.Contact;
						appointment.Properties["Activity_PersonnelContact_ID"].Value = importSettings.PersonalContact;
						appointment.Properties["Activity_Project_ID"].Value = importSettings.Project;
						appointment.Properties["Activity_ProjectTask_ID"].Value = importSettings.ProjectTask;
						appointment.Properties["Activity_AssignedTo_Team_ID"].Value = importSettings.ResponsibleTeam;

						// Zero here means not chosen, so the property keeps what CreateItem gave
						// it; the ids above are written even when zero.
						if (importSettings.ResponsibleEmployee != 0)
						{
							appointment.Properties["Activity_AssignedTo_Personnel_ID"].Value = importSettings.ResponsibleEmployee;
						}

						if (importSettings.Security != 0)
						{
							appointment.Properties["Activity_Private_Dimension_ID"].Value = importSettings.Security;
						}

						if (importSettings.AppointmentType != 0)
						{
							appointment.Properties["Activity_MeetingType_Dimension_ID"].Value = importSettings.AppointmentType;
						}

						// iCal priority 0 means undefined, so no priority dimension is set.
						if (calendarEvent.Priority != 0)
						{
							appointment.Properties["Activity_Priority_Dimension_ID"].Value = this.GetPriorityId(calendarEvent.Priority);
						}

						// Saved before the dependent rows are added, since those rows refer back
						// to it through ResolveID on its UniqueId.
						appointment.SaveToDBScript(dbs, false);

						// Add Relations
						this.CreateAdditionalRelations(dbs, appointment, importSettings.Tags);

						// Add Relations
						this.CreateAdditionalRelations(dbs, appointment, importSettings.AdditionalRelations);

						// Add Additional Participants
						this.AddAdditionalParticipants(dbs, appointment, importSettings.AdditionalParticipants);

						// Add External Participants
						this.AddExternalParticipants(dbs, appointment, importSettings.ExternalParticipants);

						// Add Ressources
						this.ReserveRessources(dbs, appointment, importSettings.Ressources);
					}
					finally
					{
						if (appointment != null)
						{
							// Pairs each CreateItem with CloseToDBScript even when a step throws;
							// the exception still leaves Do, so the caller never executes the
							// script.
							appointment.CloseToDBScript(dbs);
						}
					}


					// Counted only after the appointment and all its dependent rows were queued.
					size++;
				}
			}

			Trace.Information0(String.Format("{0} appointments imported in calendar.", calendarEvents.Count()));

			return size;
		}

		/// <summary>
		/// Queues one additional-relation item per id linking the appointment to that item; it
		/// serves both Tags and AdditionalRelations.
		/// </summary>
		private void CreateAdditionalRelations(DBScript dbs, BusinessItem appointment, IEnumerable<Int64> items)
		{
			foreach (var item in items)
			{
				BusinessItem additionalRelation = null;

				try
				{
					additionalRelation = appointment.CreateItem(Constants.Common.Objects.AdditionalRelation.Guid, false);

					additionalRelation.Properties["ItemAdditionalRelation_Item_ID"].Value = new ResolveID(appointment.UniqueId);
					additionalRelation.Properties["ItemAdditionalRelation_Related_Item_ID"].Value = item;

					additionalRelation.SaveToDBScript(dbs, false);
				}
				finally
				{
					if (additionalRelation != null)
					{
						additionalRelation.CloseToDBScript(dbs);
					}
				}
			}
		}

		/// <summary>
		/// Each participant gets a separate appointment copied from the saved one and reassigned to
		/// that personnel id; no relations or resources are added to these copies here.
		/// </summary>
		private void AddAdditionalParticipants(DBScript dbs, BusinessItem appointment, IEnumerable<Int64> additionalParticipants)
		{
			foreach (var additionalParticipant in additionalParticipants)
			{
				BusinessItem copiedAppointment = null;

				try
				{
					copiedAppointment = this.portal.CreateItem(Constants.Activities.Objects.Appointment.Guid, false);

					copiedAppointment.CopyFrom(appointment);
					copiedAppointment.Properties["Activity_AssignedTo_Personnel_ID"].Value = additionalParticipant;

					copiedAppointment.SaveToDBScript(dbs, false);
				}
				finally
				{
					if (copiedAppointment != null)
					{
						copiedAppointment.CloseToDBScript(dbs);
					}
				}
			}
		}

		private void AddExternalParticipants(DBScript dbs, BusinessItem appointment, IEnumerable<Int64> externalParticipants)
		{
			foreach (var externalParticipant in externalParticipants)
			{
				BusinessItem part = null;
				try
				{
					part = appointment.CreateItem(Constants.Activities.Objects.AppointmentExternalParticipant.Guid, false);

					part.Properties["ItemRelation_First_Item_ID"].Value = new ResolveID(appointment.UniqueId);
					part.Properties["ItemRelation_Second_Item_ID"].Value = externalParticipant;

					part.SaveToDBScript(dbs, false);
				}
				finally
				{
					if (part != null)
					{
						part.CloseToDBScript(dbs);
					}
				}
			}
		}

		/// <summary>
		/// Each resource row points to the appointment as both activity and master activity, and
		/// copies subject and dates from its properties, so the adjusted end is used.
		/// </summary>
		private void ReserveRessources(DBScript dbs, BusinessItem appointment, IEnumerable<Int64> ressources)
		{
			foreach (var ressource in ressources)
			{
				ResourceAppointment resourceAppointment = null;
				try
				{
					resourceAppointment = (ResourceAppointment)appointment.CreateItem(Constants.Activities.Objects.AppointmentResource.Guid, false);

					resourceAppointment.Properties["Activity_Activity_ID"].Value = new ResolveID(appointment.UniqueId);
					resourceAppointment.Properties["Activity_Master_Activity_ID"].Value = new ResolveID(appointment.UniqueId);
					resourceAppointment.Properties["Activity_Resource_ID"].Value = ressource;
					resourceAppointment.Properties["Activity_Subject"].Value = appointment.Properties["Activity_Subject"].Value;
					resourceAppointment.Properties["Activity_DateStart"].Value = appointment.Properties["Activity_DateStart"].Value;
					resourceAppointment.Properties["Activity_DateEnd"].Value = appointment.Properties["Activity_DateEnd"].Value;

					resourceAppointment.SaveToDBScript(dbs, false);
				}
				finally
				{
					if (resourceAppointment != null)
					{
						resourceAppointment.CloseToDBScript(dbs);
					}
				}
			}
		}

		/// <summary>
		/// iCal 1 to 4 maps to High and 6 to 9 to Low; 5 and any out-of-range value map to Normal.
		/// For example, priority 3 yields PriorityHigh.Id.
		/// </summary>
		private long GetPriorityId(int priority)
		{
			var priorityId = Constants.Common.Dimensions.PriorityNormal.Id;

			if (priority >= 1 && priority <= 4)
			{
				priorityId = Constants.Common.Dimensions.PriorityHigh.Id;
			}
			else if (priority >= 6 && priority <= 9)
			{
				priorityId = Constants.Common.Dimensions.PriorityLow.Id;
			}

			return priorityId;
		}
	}
}
