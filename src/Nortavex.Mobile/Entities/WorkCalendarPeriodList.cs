/*
 * Serializes the periods of a work calendar as a "periods" collection element.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[CollectionDataContract(Namespace = "", Name = "periods")]
	public class WorkCalendarPeriodList : List<WorkCalendarPeriod>
	{
	}
}
