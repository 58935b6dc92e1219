/*
 * Serializes a set of working intervals as a "workingtimes" collection element.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Nortavex.Mobile.Entities
{
	[CollectionDataContract(Namespace = "", Name = "workingtimes")]
	public class WorkingTimeList : List<WorkingTime>
	{
	}
}
