/*
 * Gantt time granularities from Day to Year, numbered 1 through 5.
 */
namespace Nortavex.Controls.Gantt
{
	public enum TimeScale
	{
		Day = 1,

		Week = 2,

		Month = 3,

		Quarter = 4,

		Year = 5
	}
}
