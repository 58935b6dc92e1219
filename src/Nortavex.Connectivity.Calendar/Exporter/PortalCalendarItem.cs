/*
 * Export-ready snapshot of a portal appointment in iCal terms. It is built from explicit values,
 * from a loaded appointment item, or from one row of a query table. The last two convert RTF
 * remarks to plain text, map security and priority dimensions to iCal classification and priority,
 * derive a display alarm from the reminder, and set IsPrivate. The table path also queries
 * resource names and builds a UID when the row has none.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments;
using Nortavex.Controls;
using Nortavex.ObjectModel;
using iCal;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class PortalCalendarItem
	{
		private const string ClassificationPrivate = "PRIVATE";
		private const string ClassificationConfidential = "CONFIDENTIAL";

		/// <summary>
		/// Resolves the current portal instance on each access; it is used for the resource queries
		/// and the fallback UID.
		/// </summary>
		private OblaTec.BW2Browser.Portal Portal
		{
			get { return OblaTec.BW2Browser.Portal.CurrentInstance; }
		}

		#region Properties

		public String Subject { get; private set; }
		public DateTime StartDate { get; private set; }
		public DateTime EndDate { get; private set; }
		public String Location { get; private set; }
		public String Description { get; private set; }
		public String Classification { get; private set; }
		public Int32 Priority { get; private set; }
		/// <summary>
		/// Get-only and set in every constructor, so it is never null after construction.
		/// </summary>
		public IEnumerable<String> Resources { get; }

		public Alarm Alarm { get; private set; }
		public String ICalUid { get; private set; }
		public Boolean IsPrivate { get; private set; }
		public Int64 PersonnelId { get; private set; }
		public Int64 TeamId { get; private set; }
		#endregion

		/// <summary>
		/// Description, Classification, Alarm and the owner ids stay at their defaults here, and
		/// Priority is 0.
		/// </summary>
		public PortalCalendarItem(String subject, DateTime startDate, DateTime endDate, String location, String iCalUid)
		{
			this.Subject = subject;
			this.StartDate = startDate;
			this.EndDate = endDate;
			this.Location = location;
			this.ICalUid = iCalUid;
			this.Resources = Array.Empty<String>();
		}

		public PortalCalendarItem(Business.CRM.Activity.Appointments.Appointment appointment)
		{
			this.Subject = appointment.Subject;
			this.StartDate = appointment.StartDate;
			this.EndDate = appointment.EndDate;
			this.Location = appointment.Location;
			this.Description = Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(
					appointment.Properties["Activity_Remarks"].ValueAsString, false);

			this.Classification = this.GetClassification(appointment.Properties["Activity_Private_Dimension_ID"].ValueAsInt64);
			this.Priority = this.GetPriority(appointment.Properties["Activity_Priority_Dimension_ID"].ValueAsInt64);
			this.Resources = appointment.Resources.Select(x => appointment.Portal.Cache.GetItemTextMedium(x.ResouceUniqueId.Id)).ToArray();

			this.Alarm = this.GetAlarm(this.StartDate,
				appointment.Properties["Activity_DateReminder"].ValueAsDateTime);

			// True when the current user lacks View permission on this appointment.
			this.IsPrivate = !appointment.Portal.User.HasPermission(appointment.BusinessObject.SecurityGroupGUID,
				ItemPermission.View,
				appointment.BusinessObject, appointment.ID, null);

			this.PersonnelId = appointment.AssigneeUniqueId.Id;
			this.TeamId = appointment.Properties["Activity_AssignedTo_Team_ID"].ValueAsInt64;
			this.ICalUid = appointment.ICalUid;
		}

		public PortalCalendarItem(Table table, Int32 rowIndex)
		{
			Int64 activityId = table.GetValueAsInt64(rowIndex, "Activity_ID");
			this.Subject = table.GetValue(rowIndex, "Activity_Subject").ToString();
			// These columns, and Activity_DateReminder below, must hold DateTime values, because
			// the direct cast throws on DBNull.
			this.StartDate = (DateTime)table.GetValue(rowIndex, "Activity_DateStart");
			this.EndDate = (DateTime)table.GetValue(rowIndex, "Activity_DateEnd");
			this.Location = table.GetValue(rowIndex, "Activity_Location").ToString();
			this.Description = Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(table.GetValue(rowIndex, "Activity_Remarks").ToString(), false);
			this.Classification = this.GetClassification(Convert.ToInt64(table.GetValue(rowIndex, "Activity_Private_Dimension_ID")));
			this.Priority = this.GetPriority(Convert.ToInt64(table.GetValue(rowIndex, "Activity_Priority_Dimension_ID")));
			this.Resources = this.GetResources(activityId);

			this.Alarm = this.GetAlarm(this.StartDate,
				(DateTime)table.GetValue(rowIndex, "Activity_DateReminder"));

			// A zero VisibleActivity_ID in the row marks the item as private, the table
			// counterpart of the permission check.
			this.IsPrivate = Convert.ToInt64(table.GetValue(rowIndex, "VisibleActivity_ID")) == 0;
			this.PersonnelId = Convert.ToInt64(table.GetValue(rowIndex, "Activity_AssignedTo_Personnel_ID"));
			this.TeamId = Convert.ToInt64(table.GetValue(rowIndex, "Activity_AssignedTo_Team_ID"));

			// Prefers the stored calendar UID; otherwise it builds one from the portal GUID, the
			// master activity id and the activity id.
			string calendarUid = table.GetValueAsString(rowIndex, "CalendarActivity_CalendarUID");
			if (String.IsNullOrEmpty(calendarUid))
			{
				calendarUid = new CalendarUid(Portal.GUID, table.GetValueAsInt64(rowIndex, "Activity_Master_Activity_ID"), activityId).ToString();
			}

			this.ICalUid = calendarUid;
		}

		/// <summary>
		/// The public security dimension gives an empty string, the private one gives PRIVATE, and
		/// any other id gives CONFIDENTIAL.
		/// </summary>
		private String GetClassification(Int64 classificationId)
		{
			String classification = String.Empty;
			if (classificationId != Constants.Common.Dimensions.SecurityPublic.Id)
			{
				classification = ClassificationConfidential;
				if (classificationId == Constants.Common.Dimensions.SecurityPrivate.Id)
				{
					classification = ClassificationPrivate;
				}
			}
			return classification;
		}

		/// <summary>
		/// High maps to 1 and VeryHigh to 2; any other id yields 0, which iCal treats as undefined.
		/// Imported priorities 1 to 4 therefore come back as 1.
		/// </summary>
		private Int32 GetPriority(Int64 priorityId)
		{
			var priority = 0;

			if (priorityId == Business.Constants.Common.Dimensions.PriorityHigh.Id)
			{
				priority = 1;
			}
			else if (priorityId == Business.Constants.Common.Dimensions.PriorityVeryHigh.Id)
			{
				priority = 2;
			}
			return priority;
		}

		/// <summary>
		/// Runs two queries for each call, once per table row, and matches resource ids in nested
		/// loops. A resource linked twice appears twice, and a linked id missing from terpResources
		/// is skipped.
		/// </summary>
		private List<String> GetResources(Int64 activityId)
		{
			var result = new List<String>();

			var allResourcesTable = this.Portal.GetTable("SELECT Resource_ID, Resource_Name FROM terpResources");

			var resourceTable = this.Portal.GetTable(String.Format(
				@"SELECT Activity_Resource_ID FROM terpActivities
WHERE Activity_Activity_ID = {0}
AND Activity_BOID = {1}",
					activityId, Business.Constants.Activities.Objects.AppointmentResource.Id));

			for (Int32 r = 0; r < resourceTable.RowCount; r++)
			{
				Int64 resourceId = Convert.ToInt64(resourceTable.GetValue(r, "Activity_Resource_ID"));

				for (int z = 0; z < allResourcesTable.RowCount; z++)
				{
					if (resourceId == Convert.ToInt64(allResourcesTable.GetValue(z, "Resource_ID")))
					{
						result.Add(allResourcesTable.GetValue(z, "Resource_Name").ToString());
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Returns null when the reminder is DateTime.MinValue. Otherwise the trigger is reminder
		/// minus start, so a reminder 15 minutes before a 10:00 start gives -15 minutes.
		/// </summary>
		private Alarm GetAlarm(DateTime dateStart, DateTime dateReminder)
		{
			Alarm result = null;

			if (dateReminder != DateTime.MinValue)
			{
				result = new Alarm
					{
						Trigger = new Trigger(dateReminder.Subtract(dateStart)),
						Action = AlarmAction.Display,
						Repeat = 1
					};
			}
			return result;
		}
	}
}
