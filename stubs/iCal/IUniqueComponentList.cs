// Stand-in for the `iCal` library's component list (no registry serves it): the members the parts
// call.
using System.Collections.Generic;

namespace iCal
{
	public interface IUniqueComponentList<T> : IEnumerable<T>
	{
		int Count { get; }
	}
}
