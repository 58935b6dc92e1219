/*
 * Exports a private appointment with only its times and UID and the subject replaced by "Private",
 * so no location, description, class, priority, resources or alarm reach the file.
 */
using iCal;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class ExportPrivateAppointmentStrategy : ExportAppointmentStrategy
	{
		protected override void SetEventProperties(Event evt, PortalCalendarItem calendarItem)
		{
			evt.Summary = "Private";
			evt.Start = new iCalDateTime(calendarItem.StartDate);
			evt.End = new iCalDateTime(calendarItem.EndDate);
			evt.UID = calendarItem.ICalUid;
		}
	}
}
