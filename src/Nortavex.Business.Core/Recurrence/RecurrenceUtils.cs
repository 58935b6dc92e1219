using System;

namespace Nortavex.Business.Recurrence
{
    public class RecurrenceUtils
    {
        /// <summary>
        /// Finds the nth day of a kind in the month, or the last one when DayChoice is Last,
        /// counting forward from day 1 or backward from the month's last day.
        /// </summary>
        public static DateTime GetRuleDate(int Year, int Month, WeekdayChoice WeekdayChoice, DayChoice DayChoice)
        {
            bool doFromEnd = false;
            int alterNumber = 1;
            int startAt = 1;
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
                    startAt = DateTime.DaysInMonth(Year, Month);
                    break;
            }
            // F is the step direction: +1 when counting forward from the first, -1 when counting
            // back from the last day.
            int F = 1;
            if (doFromEnd)
            {
                F = -1;
            }

            DateTime ret = new DateTime(Year, Month, startAt);
            DayOfWeek r = DayOfWeek.Sunday;
            switch (WeekdayChoice)
            {
                case WeekdayChoice.Day:
                    if (doFromEnd)
                    {
                        // For the plain Day choice, Last is the last day of the month and First to
                        // Fourth are day 1 to 4.
                        return new DateTime(Year, Month, DateTime.DaysInMonth(Year, Month));
                    }
                    else
                    {
                        return new DateTime(Year, Month, alterNumber);
                    }
                case WeekdayChoice.Weekday:
                    Int32 i1 = 0;
                    bool b1 = false;
                    switch(ret.DayOfWeek)
                    {
                        case DayOfWeek.Monday:
                        case DayOfWeek.Tuesday:
                        case DayOfWeek.Wednesday:
                        case DayOfWeek.Thursday:
                        case DayOfWeek.Friday:
                            // The start day counts as the first match if it already qualifies, so
                            // the first weekday can be the 1st itself.
                            b1 = true;
                            i1 = i1 + 1;
                            break;
                    }
                    // Stops when the match count reaches alterNumber. Last keeps alterNumber 1, so
                    // it stops at the first match going backwards.
                    while (!b1 || i1 != alterNumber)
                    {
                        ret = ret.AddDays(F);
                        switch (ret.DayOfWeek)
                        {
                            case DayOfWeek.Monday:
                            case DayOfWeek.Tuesday:
                            case DayOfWeek.Wednesday:
                            case DayOfWeek.Thursday:
                            case DayOfWeek.Friday:
                                b1 = true;
                                i1 = i1 + 1;
                                break;
                        }
                    }
                    return ret;
                case WeekdayChoice.Weekendday:
                    Int32 i2 = 0;
                    bool b2 = false;
                    switch (ret.DayOfWeek)
                    {
                        case DayOfWeek.Sunday:
                        case DayOfWeek.Saturday:
                            b2 = true;
                            i2 = i2 + 1;
                            break;
                    }
                    // Same counting as the weekday case, but Saturday and Sunday are the days that
                    // match.
                    while (!b2 || i2 != alterNumber)
                    {
                        ret = ret.AddDays(F);
                        switch (ret.DayOfWeek)
                        {
                            case DayOfWeek.Sunday:
                            case DayOfWeek.Saturday:
                                b2 = true;
                                i2 = i2 + 1;
                                break;
                        }
                    }
                    return ret;
                default:
                    // Specific day names map to a DayOfWeek and are counted the same way. Example:
                    // the second Tuesday of March 2024 is the 12th.
                    r = RecurrenceFactory.ConvertWeekdayChoiceToDayOfWeek(WeekdayChoice);
                    Int32 i = 0;
                    bool b = false;

                    if (ret.DayOfWeek == r)
                    {
                        b = true;
                        i = i + 1;
                    }
                    while (!b || i != alterNumber)
                    {
                        ret = ret.AddDays(F);
                        if (ret.DayOfWeek == r)
                        {
                            b = true;
                            i = i + 1;
                        }
                    }
                    return ret;
            }
        }
    }
}
