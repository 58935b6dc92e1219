// Stand-in for the `iCal` library's calendar interface (no registry serves it): the members the
// parts call.
namespace iCal
{
	public interface IICalendar
	{
		IUniqueComponentList<IEvent> Events { get; }

		string Method { get; set; }
	}
}
