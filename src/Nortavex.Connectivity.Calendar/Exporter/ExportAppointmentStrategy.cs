/*
 * Adds one fully populated iCalendar event per appointment. Subclasses can replace the property
 * mapping by overriding SetEventProperties.
 */
using iCal;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Connectivity.Calendar.Exporter
{
	public class ExportAppointmentStrategy : IStrategy
	{
		public void Do(iCalendar iCal, PortalCalendarItem calendarItem)
		{
			// Create attaches the new event to the calendar, so the event is serialized with it
			// without further steps.
			var calendarEvent = iCal.Create<Event>();
			SetEventProperties(calendarEvent, calendarItem);
		}

		protected virtual void SetEventProperties(Event evt, PortalCalendarItem calendarItem)
		{
			evt.Summary = calendarItem.Subject;
			evt.Start = new iCalDateTime(calendarItem.StartDate);
			evt.End = new iCalDateTime(calendarItem.EndDate);
			evt.Location = calendarItem.Location;
			evt.Description = calendarItem.Description;

			// Optional fields are copied only when present: a non-empty class, a non-zero
			// priority, any resources or a non-null alarm. Absent ones stay unset in the output.
			if (!string.IsNullOrEmpty(calendarItem.Classification))
			{
				evt.Class = calendarItem.Classification;
			}

			var priority = calendarItem.Priority;

			if (priority != 0)
			{
				evt.Priority = priority;
			}

			if (calendarItem.Resources.Any())
			{
				evt.Resources = calendarItem.Resources.ToList();
			}

			if (calendarItem.Alarm != null)
			{
				evt.Alarms.Add(calendarItem.Alarm);
			}

			evt.UID = calendarItem.ICalUid;
		}
	}
}
