/*
 * Serializes a list of work calendars as a "workcalendars" collection element.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[CollectionDataContract(Namespace = "", Name = "workcalendars")]
	public class WorkCalendarList : List<WorkCalendar>
	{
	}
}
