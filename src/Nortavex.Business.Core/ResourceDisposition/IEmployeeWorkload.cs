/*
 * Answers per-employee workload questions for a date range: total work time with or without
 * absences, planned times and maximum load factors as arrays per step, and hours for a reported
 * day.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.ResourceDisposition
{
    public interface IEmployeeWorkload
    {
        void Load(DateTime start, DateTime end, IEnumerable<long> employeeIds);
        TimeSpan GetTotalWorkTime(DateTime start, DateTime end, long employeeId, bool includeAbsences);
        TimeSpan[] GetTotalPlannedTimes(DateTime start, DateTime end, TimeSpan step, long employeeId);
        double[] GetMaxLoadFactors(DateTime start, DateTime end, TimeSpan step, long employeeId);
        decimal GetHoursPerDay(DateTime reportedDay, long employeeId);
    }
}
