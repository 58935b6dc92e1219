/*
 * Converts reported absence hours for one employee against that employee's workload. Init must run
 * first, because it loads the workload for the given period and stores the personnel ID that both
 * Get methods use.
 */
using System;
using Nortavex.Business.ResourceDisposition;

namespace Nortavex.Business.Common
{
    public class EmployeeAbsenceTimeConverter : IEmployeeAbsenceTimeConverter
    {
        private IEmployeeWorkload workload;
        private long personnelId;

        public void Init(long personnelId, DateTime reportedDateFrom, DateTime reportedDateUntil)
        {
            workload = EmployeeDispositionFactory.WorkloadInstance;
            // The end date is extended by one day so that the whole of reportedDateUntil is
            // loaded.
            workload.Load(reportedDateFrom, reportedDateUntil.AddDays(1), new[] { personnelId });
            this.personnelId = personnelId;
        }

        public decimal GetReportedHours(DateTime reportedServiceDate, decimal reportedHours)
        {
            // Sums the scheduled work time over the full calendar day of reportedServiceDate.
            decimal workTimeHours = Convert.ToDecimal(workload.GetTotalWorkTime(
                reportedServiceDate.Date, reportedServiceDate.Date.AddDays(1), personnelId, false).TotalHours);
            // If the employee has no work time that day, the reported hours count as 0; otherwise
            // they pass through unchanged.
            return ConvertReportedHoursToReportHours(workTimeHours, reportedHours);
        }

        public decimal GetReportedDays(DateTime reportedServiceDate, decimal reportedHours)
        {
            decimal hoursPerDay = workload.GetHoursPerDay(reportedServiceDate, personnelId);
            if (hoursPerDay == 0)
            {
                // Falls back to the default when the workload has no hours per day, so 17 reported
                // hours become 17 / 8.5 = 2 days.
                hoursPerDay = GetDefaultHoursPerDay();
            }
            return ConvertReportedHoursToReportDays(reportedHours, hoursPerDay);
        }

        private decimal ConvertReportedHoursToReportDays(decimal reportedHours, decimal hoursPerDay)
        {
            // Protects against an override of GetDefaultHoursPerDay that returns 0.
            if (hoursPerDay == 0)
            {
                return 0;
            }
            return reportedHours / hoursPerDay;
        }

        private decimal ConvertReportedHoursToReportHours(decimal workTimeHours, decimal reportedHours)
        {
            if (workTimeHours == 0)
            {
                return 0;
            }
            return reportedHours;
        }

        protected virtual decimal GetDefaultHoursPerDay()
        {
            return 8.5m;
        }
    }
}
