/*
 * Reads maintenance data through a Portal and builds two lists for one set of maintenance objects
 * and one date range. The first is the occurrences that a service schedule calculates for the
 * objects' active service assignments. The second is the occurrence rows already stored. Each
 * method returns an empty result at once when no object IDs are given; otherwise it runs one SQL
 * query through the shared portal. CalculateOccurrences also passes the assignment IDs to an
 * IServiceSchedule taken from ContainerFactory and tags each result with its recurrence pattern.
 */
namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using System.Threading.Tasks;
    using OblaTec.BW2Browser;
    using OblaTec.BusinessSuite;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Business.CustomerServices.Scheduling;
    using Nortavex.Diagnostics.Extensions;

    internal class ServiceOccurrenceValidationService
    {
        private static readonly TraceSource trace = new TraceSource("Business.CustomerService");

        private readonly Portal portal;

        public ServiceOccurrenceValidationService(Portal portal)
        {
            this.portal = portal;
        }
        
        /// <summary>
        /// The result is sorted by service target, then service, then occurrence index, and it is
        /// fully built before it is returned.
        /// </summary>
        public async Task<IEnumerable<ScheduledOccurrence>> CalculateOccurrences(
            IEnumerable<long> maintenanceObjectIds,
            DateTime startDate,
            DateTime endDate)
        {
            if (!maintenanceObjectIds.Any())
            {
                return Enumerable.Empty<ScheduledOccurrence>();
            }

            // The IDs are joined into the IN list as plain numbers. Only rows where the object,
            // its service assignment and the service are all active are selected, so an inactive
            // link at any level yields no occurrences for it.
            var query = 
            @"SELECT MaintenanceObjectService_ID 
            , MaintenanceObjectService_RecurrencePattern_Dimension_ID
            FROM terpMaintenanceObjects
            JOIN terpMaintenanceObjectsServices ON MaintenanceObject_ID = MaintenanceObjectService_MaintenanceObject_ID
            JOIN terpMaintenanceServices ON MaintenanceService_ID = MaintenanceObjectService_MaintenanceService_ID
            WHERE MaintenanceObject_Active = 1 AND MaintenanceObjectService_Active = 1 AND MaintenanceService_Active = 1
            AND MaintenanceObject_ID IN (" + string.Join(",", maintenanceObjectIds) + ")";

            var table = await this.portal.GetTableAsync(query);

            // Maps each service assignment ID to its recurrence pattern ID. ToDictionary throws
            // ArgumentException if one assignment ID comes back in two rows.
            var maintenanceObjectServices = table.GetTableRows().ToDictionary(
                r => Convert.ToInt64(r["MaintenanceObjectService_ID"]),
                r => Convert.ToInt64(r["MaintenanceObjectService_RecurrencePattern_Dimension_ID"]));

            // No active assignments means nothing to schedule, so the schedule is never asked.
            if (!maintenanceObjectServices.Any())
            {
                trace.Information0("No active services found for maintenance objects");
                return Enumerable.Empty<ScheduledOccurrence>();
            }

            // Each ServiceAssignmentId that the schedule returns must be one of the keys passed
            // in, or the dictionary lookup throws KeyNotFoundException. ToList runs the schedule
            // call and every lookup before the method returns.
            return ContainerFactory.GetItem<IServiceSchedule>()
                                    .GetServiceOccurrences(
                                        maintenanceObjectServices.Keys,
                                        startDate,
                                        endDate)
                                    .Select(x =>
                                        new ScheduledOccurrence()
                                        {
                                            ServiceOccurrence = x,
                                            RecurrencePatternId = maintenanceObjectServices[x.ServiceAssignmentId]
                                        })
                                    .OrderBy(x => x.ServiceOccurrence.ServiceTargetId)
                                    .ThenBy(x => x.ServiceOccurrence.ServiceId)
                                    .ThenBy(x => x.ServiceOccurrence.Index)
                                    .ToList();
        }

        /// <summary>
        /// Unlike CalculateOccurrences, no active flags are checked here, so stored occurrences of
        /// inactive objects or services are returned as well.
        /// </summary>
        public async Task<IEnumerable<GeneratedOccurrence>> LoadExistingOccurrences(
            IEnumerable<long> maintenanceObjectIds,
            DateTime startDate,
            DateTime endDate)
        {
            if (!maintenanceObjectIds.Any())
            {
                return Enumerable.Empty<GeneratedOccurrence>();
            }

            // Doubled braces produce literal ODBC {ts ...} escapes. The range includes startDate
            // and excludes endDate plus one day, so an endDate at midnight covers that whole day.
            // For example, an end at midnight on day 10 selects rows up to, but not including,
            // midnight on day 11. Fractions of a second are dropped by the format.
            var query = string.Format(@"
                SELECT MaintenanceServiceOccurrence_ID, MaintenanceServiceOccurrence_Date
                , MaintenanceServiceOccurrence_Case_ID, MaintenanceObjectService_ID, MaintenanceServiceOccurrence_Index
                FROM terpMaintenanceServiceOccurrences
                JOIN terpMaintenanceObjectsServices ON MaintenanceObjectService_ID = MaintenanceServiceOccurrence_MaintenanceObjectService_ID
                WHERE MaintenanceServiceOccurrence_Date >= {{ts '{0:yyyy-MM-dd HH:mm:ss}'}}
                AND MaintenanceServiceOccurrence_Date < {{ts '{1:yyyy-MM-dd HH:mm:ss}'}}
                AND MaintenanceObjectService_MaintenanceObject_ID IN ({2})",
                startDate,
                endDate.AddDays(1),
                string.Join(",", maintenanceObjectIds));

            var table = await this.portal.GetTableAsync(query);

            // ToList builds the list before returning, so each row is converted exactly once and
            // the table is not enumerated again by callers.
            return table.GetTableRows().Select(r => new GeneratedOccurrence()
            {
                Id = Convert.ToInt64(r["MaintenanceServiceOccurrence_ID"]),
                Date = Convert.ToDateTime(r["MaintenanceServiceOccurrence_Date"]),
                Index = Convert.ToInt32(r["MaintenanceServiceOccurrence_Index"]),
                MaintenanceObjectServiceId = Convert.ToInt64(r["MaintenanceObjectService_ID"]),
                ServiceOrderId = Convert.ToInt64(r["MaintenanceServiceOccurrence_Case_ID"])
            }).ToList();
        }
    }
}
