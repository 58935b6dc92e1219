// Stand-in for the `iCal` library's calendar writer (no registry serves it): Ical.Net's
// CalendarSerializer writes the text.
using System.IO;
using System.Text;
using Ical.Net.Serialization;

namespace iCal.Serialization.iCalendar
{
	public class iCalendarSerializer
	{
		/// <summary>Writes the calendar as UTF-8 text (no byte order mark) to the file, replacing it.</summary>
		public void Serialize(global::iCal.iCalendar calendar, string filePath)
		{
			File.WriteAllText(filePath, this.SerializeToString(calendar), new UTF8Encoding(false));
		}

		public string SerializeToString(global::iCal.iCalendar calendar)
		{
			return new CalendarSerializer().SerializeToString(calendar.Inner);
		}
	}
}
