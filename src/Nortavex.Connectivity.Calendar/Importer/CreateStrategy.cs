/*
 * Adds one holiday to a work calendar by queuing its insert in a shared DB script instead of
 * saving it immediately.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using Nortavex.Business;
using iCal;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class CreateStrategy : IStrategy
	{
		private Portal Portal
		{
			get { return Portal.CurrentInstance; }
		}

		public ImportStatus Do(DBScript dbs, IEvent calendarEvent, long workCalendarId)
		{
			var holiday = Portal.CreateItem(Constants.Organization.Objects.Holiday.Guid, false);

			try
			{
				holiday.Properties["WorkCalendarException_Name"].Value = calendarEvent.Summary;
				// Only the date part of the event start is stored, which matches the midnight
				// timestamp that the duplicate check queries.
				holiday.Properties["WorkCalendarException_DateStart"].Value = calendarEvent.Start.Date.Date;
				holiday.Properties["WorkCalendarException_WorkCalendar_ID"].Value = workCalendarId;
				holiday.SaveToDBScript(dbs, false);
			}
			finally
			{
				// Closed in finally, so the item is released to the script even when setting a
				// property or saving fails.
				holiday?.CloseToDBScript(dbs);
			}

			return ImportStatus.Created;
		}
	}
}
