/*
 * Flags, one bit per kind of difference, so Interval | EndDate is 2 | 8 = 10; None (0) has no bit
 * set.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    /// <summary>
    /// Defines the recurrence differences
    /// </summary>
    [Flags]
    public enum RecurrenceDifferences
    {
        None = 0,
        PatternType = 1,
        Interval = 2,
        StartDate = 4,
        EndDate = 8,
        TimeOfDay = 16,
        PatternTypeSpecific = 32
    }
}
