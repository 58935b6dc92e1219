/*
 * Exercises monthly and yearly recurrences. Each can be built with an occurrence count or an end
 * date. The tests compute the date of an occurrence from its index (counted from 1) and the index
 * from a date, list occurrences in a range while skipping given dates, and compare recurrences for
 * equality.
 */
using System;
using System.Linq;
using Nortavex.Business.Recurrence;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class RecurrenceTests
    {
        [Fact]
        public void MonthlyOnDay31ClampsToShortMonthsAndSkipsBlockedDates()
        {
            // Starts 31 January 2024, every month, at 9:00, four occurrences, on day 31.
            var recurrence = new MonthlyRecurrence(new DateTime(2024, 1, 31), 1, TimeSpan.FromHours(9), TimeSpan.FromHours(10), 4, 31);

            // The blocked 31 March is the third occurrence. It is dropped, and the remaining three
            // are 31 January, then 29 February (2024 is a leap year), then 30 April as the clamped
            // fourth.
            var occurrences = recurrence.GetOccurrences(new DateTime(2024, 1, 1), new DateTime(2024, 12, 31), new[] { new DateTime(2024, 3, 31) });

            Assert.Equal(new[] { new DateTime(2024, 1, 31, 9, 0, 0), new DateTime(2024, 2, 29, 9, 0, 0), new DateTime(2024, 4, 30, 9, 0, 0) },
                occurrences.Select(x => x.Start));
            // The effective end is the fourth occurrence, 30 April, because the blocked date still
            // counts toward the four.
            Assert.Equal(new DateTime(2024, 4, 30), recurrence.EffectiveEndDate);
            // The index of 31 March is still 3, although that date is blocked.
            Assert.Equal(3, recurrence.CalculateOccurrenceIndex(new DateTime(2024, 3, 31)));
        }

        [Fact]
        public void MonthlyStartsInTheNextMonthWhenTheDayHasPassed()
        {
            // 20 January is past day 10, so the first date is 10 February. Every two months gives
            // 10 April and 10 June, all on or before 30 June, so there are three occurrences. A
            // fourth would fall on 10 August, past the end, and is refused.
            var recurrence = new MonthlyRecurrence(new DateTime(2024, 1, 20), new DateTime(2024, 6, 30), 2, TimeSpan.Zero, TimeSpan.Zero, 10);

            Assert.Equal(new DateTime(2024, 2, 10), recurrence.CalculateOccurrenceDate(1));
            Assert.Equal(new DateTime(2024, 4, 10), recurrence.CalculateOccurrenceDate(2));
            Assert.Equal(3, recurrence.EffectiveNumberOfOccurrences);
            Assert.Throws<ArgumentException>(() => recurrence.CalculateOccurrenceDate(4));
        }

        [Fact]
        public void MonthlyWithEndDateEqualsSameWithOccurrenceCount()
        {
            var byEndDate = new MonthlyRecurrence(new DateTime(2024, 1, 20), new DateTime(2024, 6, 30), 2, TimeSpan.Zero, TimeSpan.Zero, 10);
            var byCount = new MonthlyRecurrence(new DateTime(2024, 1, 20), 2, TimeSpan.Zero, TimeSpan.Zero, 3, 10);

            // Both forms give the same three dates, so they compare equal and hash alike. The cast
            // picks the Equals overload for the base type and checks that null is unequal.
            Assert.True(byEndDate.Equals(byCount));
            Assert.Equal(byEndDate.GetHashCode(), byCount.GetHashCode());
            Assert.False(byEndDate.Equals((Recurrence.Recurrence)null));
        }

        [Fact]
        public void YearlyEveryTwoYearsCountsFromTheFirstOccurrence()
        {
            // Yearly on 10 March, every two years from a start of 15 June 2020. March 2020 lies
            // before the start, so the first date is 2021 and the second 2023; counting from 2020
            // would give 2022.
            var recurrence = new YearlyRecurrence(new DateTime(2020, 6, 15), 2, TimeSpan.Zero, TimeSpan.Zero, 10, 3);

            Assert.Equal(new DateTime(2021, 3, 10), recurrence.CalculateOccurrenceDate(1));
            Assert.Equal(new DateTime(2023, 3, 10), recurrence.CalculateOccurrenceDate(2));
            Assert.Equal(1, recurrence.CalculateOccurrenceIndex(new DateTime(2021, 3, 10)));
            Assert.Equal(2, recurrence.CalculateOccurrenceIndex(new DateTime(2023, 3, 10)));
        }
    }
}
