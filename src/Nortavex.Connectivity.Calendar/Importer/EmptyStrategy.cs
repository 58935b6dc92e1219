/*
 * Skips an event whose date already has a holiday; returning Ignored keeps the event out of the
 * imported count.
 */
using OblaTec.BW2Browser.Database;
using iCal;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class EmptyStrategy: IStrategy
	{
		public ImportStatus Do(DBScript dbs, IEvent calendarEvent, long workCalendarId)
		{
			return ImportStatus.Ignored;
		}
	}
}
