/*
 * Works out how many rental days can be billed up to a given date. The count is the work days
 * since the rental start, minus non-weekend holidays from the employee calendar and minus pause
 * days, with holidays inside pauses added back once. RentalInterval and PauseIntervals must be set
 * before calling; ExistingInvoiceItems gives the days already billed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Nortavex.Business.ResourceDisposition;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.Rental
{
	public class RentalInvoicingStrategy
	{
		/// <summary>
		/// Both default to empty arrays, so the counting methods work when nothing has been
		/// assigned.
		/// </summary>
		public IReadOnlyList<RentalInvoicingItem> ExistingInvoiceItems { get; set; } = Array.Empty<RentalInvoicingItem>();
		public IReadOnlyList<DateTimeInterval> PauseIntervals { get; set; } = Array.Empty<DateTimeInterval>();

		protected readonly ITimeService timeService;
		protected readonly IEmployeeCalendarInfo employeeCalendar;

		public RentalInvoicingStrategy(ITimeService timeService, IEmployeeCalendarInfo employeeCalendar)
		{
			this.timeService = timeService;
			this.employeeCalendar = employeeCalendar;
		}

		public DateTimeInterval RentalInterval { get; set; }
		public AdditionalCosts TransportToLocation { get; set; }
		public AdditionalCosts TransportFromLocation { get; set; }
		public decimal FuelRefillQuantity { get; set; }

		public int GetNumberOfPauseDaysToDate(DateTime toDate)
		{
			int numberOfPauseDays = 0;

			foreach (var pauseInterval in PauseIntervals.Where(x => !x.IsEmpty))
			{
				var (startDate, endDate) = GetPauseDays(pauseInterval, toDate);
				// A pause that covers no whole day ends up with its start after its end and adds
				// nothing.
				if (startDate > endDate)
				{
					continue;
				}

				numberOfPauseDays += startDate.GetNumberOfWorkDays(endDate);
			}

			return numberOfPauseDays;
		}

		/// <summary>
		/// Clips a pause to the rental and rounds it to whole days: a start after midnight moves to
		/// the next day, and the day the pause ends is dropped. The end is then capped at toDate,
		/// so a pause from day 3 10:00 to day 7 08:00 gives days 4 to 6.
		/// </summary>
		private (DateTime Start, DateTime End) GetPauseDays(DateTimeInterval pauseInterval, DateTime toDate)
		{
			var startDate = pauseInterval.Start.Max(RentalInterval.Start);
			if (startDate.TimeOfDay != TimeSpan.Zero)
			{
				startDate = startDate.Date.AddDays(1);
			}

			var endDate = RentalInterval.End.Min(pauseInterval.End);
			endDate = endDate.Date.AddDays(-1);
			if (toDate.Date < endDate.Date)
			{
				endDate = toDate.Date;
			}

			return (startDate, endDate);
		}
		public int GetNumberOfHolidaysToDate(DateTime toDate) => GetWorkDayHolidaysToDate(toDate).Count();

		private IEnumerable<NamedDateTimeInterval> GetWorkDayHolidaysToDate(DateTime toDate)
		{
			// Without a calendar, no holidays are deducted.
			if (employeeCalendar == null)
			{
				return Enumerable.Empty<NamedDateTimeInterval>();
			}

			return employeeCalendar
				.GetHolidays(RentalInterval.Start, toDate)
				.Where(x => !x.Start.IsWeekEnd());
		}
		/// <summary>
		/// Only Rent items count; the nullable sum becomes an int, and the result is 0 when there
		/// are no Rent items.
		/// </summary>
		public int GetNumberOfInvoicedDays() =>
			ExistingInvoiceItems
				.Where(x => x.ItemType == RentalInvoicingItemTypes.Rent)
				.Sum(x => (int?)x.Quantity)
				.GetValueOrDefault();

		/// <summary>
		/// Billable days are the work days from the rental start to toDate, minus holidays and
		/// pause days in that range. A holiday inside a pause is subtracted only once.
		/// </summary>
		public int GetNumberOfWorkDaysToDate(DateTime toDate) =>
			RentalInterval.Start.GetNumberOfWorkDays(toDate) -
			GetNumberOfHolidaysToDate(toDate) -
			GetNumberOfPauseDaysToDate(toDate) +
			GetNumberOfHolidaysInPausesToDate(toDate);

		/// <summary>
		/// Matches each holiday against the same clipped day ranges that GetPauseDays gives the
		/// pause count, so the add-back lines up with the days that were subtracted.
		/// </summary>
		private int GetNumberOfHolidaysInPausesToDate(DateTime toDate) =>
			GetWorkDayHolidaysToDate(toDate)
				.Count(x => PauseIntervals.Where(p => !p.IsEmpty).Select(p => GetPauseDays(p, toDate))
					.Any(p => x.Start.Date >= p.Start.Date && x.Start.Date <= p.End));
	}
}
