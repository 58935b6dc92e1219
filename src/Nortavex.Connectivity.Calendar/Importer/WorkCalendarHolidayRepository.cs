/*
 * Looks up an existing holiday in a work calendar by its exact start timestamp.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class WorkCalendarHolidayRepository : IWorkCalendarHolidayRepository
	{
		private Portal Portal
		{
			get { return Portal.CurrentInstance; }
		}

		public long GetHolidayId(long workCalendarId, DateTime date)
		{
			// Matches this calendar's holiday rows whose start equals date exactly, so callers
			// pass a midnight value, as the create step stores.
			var table = Portal.GetTable($@"SELECT WorkCalendarException_ID
                FROM terpWorkCalendarsExceptions
                WHERE WorkCalendarException_BOID = {Constants.Organization.Objects.Holiday.Id}
                AND WorkCalendarException_WorkCalendar_ID = {workCalendarId}
                AND WorkCalendarException_DateStart = {{ts '{date:yyyy-MM-dd HH:mm:ss}'}}");

			// Zero means no holiday was found; the importer takes it as the signal to create one.
			if (table.RowCount == 0)
			{
				 return 0;
			}

			return Convert.ToInt64(table.GetValue("WorkCalendarException_ID"));
		}
	}
}
