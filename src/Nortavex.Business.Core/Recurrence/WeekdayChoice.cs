namespace Nortavex.Business.Recurrence
{
    public enum WeekdayChoice : byte
    {
        /// <summary>
        /// Starts at 1; Day, Weekday and Weekendday come before the named days.
        /// </summary>
        Day = 1,
        Weekday,
        Weekendday,
        Monday,
        Tuesday,
        Wednesday,
        Thursday,
        Friday,
        Saturday,
        Sunday,

        // Names under which the recurrence settings know the same choices.
        WorkingDay = Weekday,
        NonWorkingDay = Weekendday
    }
}
