// Stand-in for the `iCal` library's event interface (no registry serves it): the members the parts
// call.
namespace iCal
{
	public interface IEvent
	{
		string Summary { get; set; }
		IDateTime Start { get; set; }
		IDateTime End { get; set; }
		string Location { get; set; }
		string Description { get; set; }
		/// <summary>iCalendar PRIORITY: 0 undefined, 1 highest ... 9 lowest.</summary>
		int Priority { get; set; }
		string UID { get; set; }
	}
}
