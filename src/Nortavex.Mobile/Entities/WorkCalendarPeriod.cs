/*
 * A dated range of a work calendar, marked as working or not, with its own working times, in fixed
 * order.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "period")]
	public class WorkCalendarPeriod
	{
		[DataMember(Order = 1)]
		public DateTime start;

		[DataMember(Order = 2)]
		public DateTime end;

		[DataMember(Order = 3)]
		public bool isWorking;

		[DataMember(Order = 4)]
		public WorkingTimeList workingTimes;
	}
}
