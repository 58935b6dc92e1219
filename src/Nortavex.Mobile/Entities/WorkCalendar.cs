/*
 * Describes a named work calendar running from start to end, with dated periods and weekday rules
 * that each hold working times; Order fixes the serialized sequence.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "workcalendar")]
	public class WorkCalendar
	{
		[DataMember(Order = 1)]
		public string name;

		[DataMember(Order = 2)]
		public DateTime start;

		[DataMember(Order = 3)]
		public DateTime end;

		[DataMember(Order = 4)]
		public WorkCalendarPeriodList periods;

		[DataMember(Order = 5)]
		public WorkCalendarWeekDayList weekdays;
	}
}
