using System;

namespace Nortavex
{
    /// <summary>
    /// The clock and time zone the application works in.
    /// </summary>
    public interface ITimeService
    {
        DateTime Now { get; }

        DateTime Today { get; }

        TimeZoneInfo LocalTimeZone { get; }

        /// <summary>
        /// The same instant expressed at <see cref="LocalTimeZone"/>'s offset.
        /// </summary>
        DateTimeOffset ToLocalTime(DateTimeOffset dateTimeOffset);

        /// <summary>
        /// Reads <paramref name="dateTime"/> as wall-clock time in <see cref="LocalTimeZone"/>.
        /// </summary>
        DateTimeOffset ToDateTimeOffset(DateTime dateTime);
    }
}
