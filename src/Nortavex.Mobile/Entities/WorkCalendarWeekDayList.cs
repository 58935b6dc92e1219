/*
 * Serializes a calendar's weekday rules as a "weekdays" collection element.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[CollectionDataContract(Namespace = "", Name = "weekdays")]
	public class WorkCalendarWeekDayList : List<WorkCalendarWeekDay>
	{
	}
}
