/*
 * Loads every calendar in an iCal file and merges their events into one new calendar, dropping
 * repeated events along the way.
 */
using System;
using iCal;
using System.Diagnostics;
using System.Linq;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class ICalParser
	{
		private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		public iCal.iCalendar GetICalendar(string filePath)
		{
			Trace.Information0("Starting to parse iCal file.");
			var calendar = new iCal.iCalendar();

			foreach (IICalendar item in iCal.iCalendar.LoadFromFile(filePath))
			{
				foreach (IEvent iCalEvent in item.Events)
				{
					// An event with the same summary and start date as one already kept is skipped
					// with a warning, so the first copy wins. Three copies keep one event and log
					// two warnings.
					if (calendar.Events
							.ToList()
							.Count(x => x.Summary == iCalEvent.Summary && x.Start.Date == iCalEvent.Start.Date) > 0)
					{
						TraceSourceExtensions.Warning1(Trace, "The holiday '" + iCalEvent.Summary + "' exists more than once in the iCal file.");
					}
					else
					{
						calendar.AddChild(iCalEvent);
					}
				}
			}

			Trace.Information0("iCal file is parsed.");
			
			return calendar;
		}
	}
}
