/*
 * One weekday rule of a work calendar: the day as an integer, whether it is working, and its
 * working times.
 */
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "weekday")]
	public class WorkCalendarWeekDay
	{
		[DataMember(Order = 1)]
		public int dayOfWeek;

		[DataMember(Order = 2)]
		public bool isWorking;

		[DataMember(Order = 3)]
		public WorkingTimeList workingTimes;
	}
}
