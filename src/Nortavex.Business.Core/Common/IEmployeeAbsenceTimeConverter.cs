/*
 * Declares converting reported absence hours into hours or days for a service date; Init takes the
 * employee and the reported date range.
 */
using System;

namespace Nortavex.Business.Common
{
    public interface IEmployeeAbsenceTimeConverter
    {
        void Init(long personnelId, DateTime reportedDateFrom, DateTime reportedDateUntil);

        decimal GetReportedHours(DateTime reportedServiceDate, decimal reportedHours);

        decimal GetReportedDays(DateTime reportedServiceDate, decimal reportedHours);
    }
}
