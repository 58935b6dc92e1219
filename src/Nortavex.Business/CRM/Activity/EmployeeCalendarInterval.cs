/*
 * Pairs an appointment, its master appointment and an employee with the time span the appointment
 * occupies. All-day appointments are turned into a span that ends after their last day.
 */
using System;

namespace Nortavex.Business.CRM.Activity
{
	public class EmployeeCalendarInterval
	{
		public ObjectModel.ItemUniqueId UniqueId { get; }
		public ObjectModel.ItemUniqueId MasterUniqueId { get; }

		public ObjectModel.ItemUniqueId EmployeeUniqueId { get; }

		public DateTimeInterval Interval { get; }

		/// <summary>
		/// relatedItemUniqueId is stored as EmployeeUniqueId.
		/// </summary>
		public EmployeeCalendarInterval(ObjectModel.ItemUniqueId uniqueId, ObjectModel.ItemUniqueId masterUniqueId, ObjectModel.ItemUniqueId relatedItemUniqueId, DateTimeInterval interval)
		{
			UniqueId = uniqueId;
			MasterUniqueId = masterUniqueId;
			EmployeeUniqueId = relatedItemUniqueId;
			Interval = interval;
		}

		public EmployeeCalendarInterval(ObjectModel.ItemUniqueId uniqueId, ObjectModel.ItemUniqueId masterUniqueId, ObjectModel.ItemUniqueId relatedItemUniqueId, DateTime start, DateTime end, bool isAllDay)
			: this(uniqueId, masterUniqueId, relatedItemUniqueId, AppointmentToInteval(start, end, isAllDay))
		{
		}

		/// <summary>
		/// All-day start and end must fall exactly at midnight, or this throws. Their end is moved
		/// one day later, so an all-day appointment whose start and end share the same midnight
		/// becomes a 24-hour interval. Timed appointments pass through unchanged.
		/// </summary>
		public static DateTimeInterval AppointmentToInteval(DateTime start, DateTime end, bool isAllDay)
		{
			if (isAllDay)
			{
				if (start.TimeOfDay != TimeSpan.Zero || end.TimeOfDay != TimeSpan.Zero)
				{
					throw new ArgumentException($"All day appointment start and end dates cannot have time component: [{start:g}, {end:g}]");
				}
			}

			if (!isAllDay)
			{
				return new DateTimeInterval(start, end);
			}
			return new DateTimeInterval(start, end.AddDays(1));
		}
	}
}
