/*
 * Finds the date in a month that a relative rule names: the first to fourth or the last day,
 * weekday, weekend day or specific day of the week. The search starts from the 1st, or from the
 * last day for Last, and steps one day at a time in that direction. It counts matches until the
 * wanted count is reached.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    public class RecurrenceUtils
    {
        public static DateTime GetRuleDate(int Year, int Month, WeekdayChoice WeekdayChoice, DayChoice DayChoice)
        {
            bool doFromEnd = false;
            int alterNumber = 1;
            int startAt = 1;
            // Any DayChoice value other than the four listed keeps the count at 1 and counts
            // forward from the 1st.
            switch (DayChoice)
            {
                case DayChoice.Second:
                    alterNumber = 2;
                    break;
                case DayChoice.Third:
                    alterNumber = 3;
                    break;
                case DayChoice.Fourth:
                    alterNumber = 4;
                    break;
                case DayChoice.Last:
                    doFromEnd = true;
                    // Last searches backwards and stops at the first match, so alterNumber stays
                    // 1.
                    startAt = DateTime.DaysInMonth(Year, Month);
                    break;
            }
            // step is the direction: +1 when counting forward from the first, -1 when counting
            // back from the last day.
            int step = 1;
            if (doFromEnd)
            {
                step = -1;
            }

            DateTime ret = new DateTime(Year, Month, startAt);
            DayOfWeek targetDay = DayOfWeek.Sunday;
            switch (WeekdayChoice)
            {
                case WeekdayChoice.Day:
                    if (doFromEnd)
                    {
                        // Plain days need no search: the Nth day is day N, and Last is the month's
                        // final day.
                        return new DateTime(Year, Month, DateTime.DaysInMonth(Year, Month));
                    }
                    else
                    {
                        return new DateTime(Year, Month, alterNumber);
                    }
                case WeekdayChoice.Weekday:
                    Int32 weekdayCount = 0;
                    bool weekdayFound = false;
                    // The starting day is tested once before the loop so it can count as the first
                    // match.
                    switch(ret.DayOfWeek)
                    {
                        case DayOfWeek.Monday:
                        case DayOfWeek.Tuesday:
                        case DayOfWeek.Wednesday:
                        case DayOfWeek.Thursday:
                        case DayOfWeek.Friday:
                            weekdayFound = true;
                            weekdayCount = weekdayCount + 1;
                            break;
                    }
                    // Example: for the second weekday of a month beginning on a Saturday, the 1st
                    // and 2nd are skipped, the 3rd counts as one and the 4th as two, giving the
                    // 4th. Every month has at least twenty weekdays, eight weekend days and four
                    // of each day of the week, so the fourth match forward and the first match
                    // backward stay inside the month.
                    while (!weekdayFound || weekdayCount != alterNumber)
                    {
                        ret = ret.AddDays(step);
                        switch (ret.DayOfWeek)
                        {
                            case DayOfWeek.Monday:
                            case DayOfWeek.Tuesday:
                            case DayOfWeek.Wednesday:
                            case DayOfWeek.Thursday:
                            case DayOfWeek.Friday:
                                weekdayFound = true;
                                weekdayCount = weekdayCount + 1;
                                break;
                        }
                    }
                    return ret;
                case WeekdayChoice.Weekendday:
                    Int32 weekendDayCount = 0;
                    bool weekendDayFound = false;
                    switch (ret.DayOfWeek)
                    {
                        case DayOfWeek.Sunday:
                        case DayOfWeek.Saturday:
                            weekendDayFound = true;
                            weekendDayCount = weekendDayCount + 1;
                            break;
                    }
                    while (!weekendDayFound || weekendDayCount != alterNumber)
                    {
                        ret = ret.AddDays(step);
                        switch (ret.DayOfWeek)
                        {
                            case DayOfWeek.Sunday:
                            case DayOfWeek.Saturday:
                                weekendDayFound = true;
                                weekendDayCount = weekendDayCount + 1;
                                break;
                        }
                    }
                    return ret;
                default:
                    // Any other choice names a single day of the week; for the third Monday of a
                    // month starting on a Wednesday, matches fall on the 6th, 13th and 20th,
                    // giving the 20th.
                    targetDay = RecurrenceFactory.ConvertWeekdayChoiceToDayOfWeek(WeekdayChoice);
                    Int32 dayCount = 0;
                    bool dayFound = false;

                    if (ret.DayOfWeek == targetDay)
                    {
                        dayFound = true;
                        dayCount = dayCount + 1;
                    }
                    while (!dayFound || dayCount != alterNumber)
                    {
                        ret = ret.AddDays(step);
                        if (ret.DayOfWeek == targetDay)
                        {
                            dayFound = true;
                            dayCount = dayCount + 1;
                        }
                    }
                    return ret;
            }
        }
    }
}
