/*
 * Turns a stored relative choice into a concrete interval from the local current date at the time
 * of the call, so one saved filter moves with the calendar; each interval ends at the midnight
 * after its last covered day.
 */
using System;
using Nortavex.Controls.Scheduler;

namespace Nortavex.Controls.ListOfItems.Grid
{
    /// <summary>
	/// Значение поля даты, заданное при помощи относительного значения
	/// </summary>
    public class GridColumnDateFilterRelativeValue : GridColumnDateFilterValue
    {
        public DatesPeriodModelItemType Value { get; set; }
        public override UnboundedDateTimeInterval GetInterval()
		{
            switch (Value)
			{
                case DatesPeriodModelItemType.Today:
                    return new UnboundedDateTimeInterval(DateTime.Today, DateTime.Today.AddDays(1));
                case DatesPeriodModelItemType.Yesterday:
                    return new UnboundedDateTimeInterval(DateTime.Today.AddDays(-1), DateTime.Today);
                // Lately spans the 14 days before today plus today: Today-14 up to Today+1, 15
                // days in all.
                case DatesPeriodModelItemType.Lately:
                    return new UnboundedDateTimeInterval(DateTime.Today.AddDays(-14), DateTime.Today.AddDays(1));
                case DatesPeriodModelItemType.Tomorrow:
                    return new UnboundedDateTimeInterval(DateTime.Today.AddDays(1), DateTime.Today.AddDays(2));
                default:
					throw new ArgumentOutOfRangeException("Value");
            }
        }
    }
}
