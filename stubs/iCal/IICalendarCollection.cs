// Stand-in for the `iCal` library's list of the calendars of one file (no registry serves it).
using System.Collections.Generic;

namespace iCal
{
	public interface IICalendarCollection : IList<IICalendar>
	{
	}

	internal sealed class iCalendarCollection : List<IICalendar>, IICalendarCollection
	{
	}
}
