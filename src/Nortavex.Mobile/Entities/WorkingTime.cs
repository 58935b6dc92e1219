/*
 * One working interval whose start and end are TimeSpan values, serialized in that order.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[DataContract(Namespace = "", Name = "workingtime")]
	public class WorkingTime
	{
		[DataMember(Order = 1)]
		public TimeSpan start;

		[DataMember(Order = 2)]
		public TimeSpan end;
	}
}
