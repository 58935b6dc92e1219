/*
 * Loads appointments from the portal as PortalCalendarItem values, either one item opened by its
 * unique id or many read from a SQL table. The bulk path appends export filters to a base query
 * and yields one item per row. Because it is an iterator, the SQL is built and run only when the
 * caller starts enumerating.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class CalendarRepository : ICalendarRepository
	{
		private readonly Portal portal;

		public CalendarRepository(Portal portal)
		{
			this.portal = portal;
		}

		public PortalCalendarItem LoadPortalCalendarItem(ItemUniqueId uniqueId)
		{
			// Throws when the id opens no appointment; the finally block closes the item even if
			// building the PortalCalendarItem fails.
			var appointment = portal.OpenTypedItem<Appointment>(uniqueId, BusinessItem.OpenStyle.Normal)
				?? throw new ArgumentException($"Appointment [{uniqueId}] not found");

			try
			{
				return new PortalCalendarItem(appointment);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(appointment);
			}
		}

		public IEnumerable<PortalCalendarItem> LoadPortalCalendarItems(CalendarExportSettings settings)
		{
			var sql = GetSqlQuery();

			// Excludes recurrence instances and recycle-bin rows. The 0 at the head of each IN
			// list keeps the list valid when no ids are given: no teams give IN (0), and ids 5 and
			// 7 give (05,7). The end bound is midnight after the end date, so the whole end day is
			// included. Doubled braces emit ODBC {ts '...'} literals.
			sql += $@"
AND Activity_Recurrence_ID IS NULL
AND Activity_RecycleBin = 0
AND (Activity_AssignedTo_Personnel_ID IN (0{string.Join(",", settings.Personnels)}) OR Activity_AssignedTo_Team_ID IN (0{string.Join(",", settings.Teams)}))
AND Activity_DateStart >= {{ts '{settings.DateStart.Date:yyyy-MM-dd HH:mm:ss}'}}
AND Activity_DateEnd < {{ts '{settings.DateEnd.Date.AddDays(1):yyyy-MM-dd HH:mm:ss}'}}";

			var table = portal.GetTable(sql);

			for (var i = 0; i < table.RowCount; i++)
			{
				yield return new PortalCalendarItem(table, i);
			}
		}

		private string GetSqlQuery()
		{
			// Left joins keep appointments that have no calendar UID row. VisibleActivity_ID is
			// non-null only for activities that pass the WhereHidePrivate template condition.
			// Doubled braces keep the placeholder text literal, and the query then goes through
			// ReplaceSQL.
			var sql = $@"SELECT Activity_ID, Activity_Subject, Activity_DateStart, Activity_DateEnd, Activity_Location, 
Activity_Remarks, Activity_Private_Dimension_ID, Activity_Priority_Dimension_ID, Activity_DateReminder, Activity_AssignedTo_Personnel_ID, Activity_AssignedTo_Team_ID
, Activity_Master_Activity_ID,CalendarActivity_CalendarUID, VisibleActivity_ID
FROM terpActivities
LEFT JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
LEFT JOIN (SELECT Activity_ID AS VisibleActivity_ID FROM terpActivities WHERE [{{SQLTemplate.Activities.WhereHidePrivate}}]) vVisibleActivities ON Activity_ID = vVisibleActivities.VisibleActivity_ID
WHERE Activity_BOID = {Constants.Activities.Objects.Appointment.Id}";

			sql = portal.Application.StartItem.ReplaceSQL(sql, false);
			return sql;
		}
	}
}
