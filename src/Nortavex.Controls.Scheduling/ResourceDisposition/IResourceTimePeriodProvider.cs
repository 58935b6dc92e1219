/*
 * Supplies the time periods within a start–end range, grouped by their TimeReasonType.
 */
using System;
using System.Collections.Generic;
using Nortavex.Controls.ResourceDisposition;

namespace Nortavex.Controls.ResourceDisposition
{
    public interface IResourceTimePeriodProvider
    {
        IDictionary<TimeReasonType, ICollection<TimePeriodInfo>> GetTimeReasons(DateTime start, DateTime end);
    }
}
