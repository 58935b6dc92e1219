/*
 * Creates service orders for active maintenance object services. Each public entry point loads the
 * active assignments (assignment, service and object all active) and asks the resolved
 * IServiceSchedule for occurrences. It then hands them to GenerateServiceOccurrences, which calls
 * the resolved IMaintenanceServiceGenerator once per occurrence. ScheduleAll covers the window
 * fixed at construction, and Schedule covers one assignment with no upper date.
 * CheckMissingOccurrences compares occurrences calculated for a recent window against the stored
 * ones and can create those that are missing. Progress and error callbacks are optional; without
 * an error callback the first failure is rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CustomerServices.MaintenanceRepair;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <inheritdoc/>
    public class MaintenanceServiceScheduler : IMaintenanceServiceScheduler
    {
        /// <summary>
        /// Default trace source for customer service business operations
        /// </summary>
        protected static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Business.CustomerService");
        /// <summary>
        /// Used for the server date in the constructor, for the assignment query and by the
        /// validation service in CheckMissingOccurrences.
        /// </summary>
        protected readonly OblaTec.BW2Browser.Portal portal;
        /// <summary>
        /// The window used by ScheduleAll is fixed once in the constructor; Schedule uses only the
        /// start.
        /// </summary>
        protected DateTime startDate;
        protected DateTime endDate;
        protected IServiceSchedule serviceSchedule;
        protected IMaintenanceServiceGenerator serviceGenerator;

        /// <summary>
        /// Creates new instance of <see cref="MaintenanceServiceScheduler" /> class
        /// </summary>
        /// <param name="portal">Portal instance</param>
        public MaintenanceServiceScheduler(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
            this.serviceSchedule = ContainerFactory.GetItem<IServiceSchedule>();
            this.serviceGenerator = ContainerFactory.GetItem<IMaintenanceServiceGenerator>();
            // Only the date part is kept, so the window starts at midnight. For example, with
            // ScheduleServiceMaxDays set to 30, any server time on day D gives a window from D
            // 00:00 to D+30 00:00.
            this.startDate = this.portal.ServerDate.Date;
            this.endDate = this.startDate.AddDays(Constants.CustomerServices.Registry.ScheduleServiceMaxDays.Value);
        }

        /// <inheritdoc/>
        public int ScheduleAll(CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError)
        {
            var maintenanceObjectServices = LoadObjectServices();
            // The early return matters: GetNextServiceOccurrences goes through GetPolicies, which
            // throws ArgumentException on an empty id list. With nothing to schedule, one 0-of-0
            // progress report is sent instead.
            if (!maintenanceObjectServices.Any())
            {
                if (progressChange != null)
                {
                    progressChange(new ProgressEventArgs(0, 0, "No maintenance services to schedule"));
                }
                return 0;
            }
            if (progressChange != null)
            {
                progressChange(new ProgressEventArgs(0, maintenanceObjectServices.Count(), $"Starting scheduling for {maintenanceObjectServices.Count()} maintenance service(s)"));
            }
            // With excludeExisting set, each policy continues from its assignment's latest stored
            // occurrence date when one exists. At most one occurrence per assignment comes back,
            // and it is dropped when it falls after endDate.
            var serviceOccurrences = this.serviceSchedule.GetNextServiceOccurrences(maintenanceObjectServices.Select(x => x.MaintenanceObjectServiceId).ToList(), this.startDate, this.endDate, true);
            if (progressChange != null)
            {
                // From here on, the progress total is the occurrence count rather than the
                // assignment count.
                progressChange(new ProgressEventArgs(0, serviceOccurrences.Count(), $"Generating [{serviceOccurrences.Count()}] service occurrence(s) for [{maintenanceObjectServices.Count()}] maintenance service(s)"));
            }
            this.GenerateServiceOccurrences(serviceOccurrences, maintenanceObjectServices, cancellationToken, progressChange, handleOccurrenceError);
            if (progressChange != null)
            {
                progressChange(new ProgressEventArgs(serviceOccurrences.Count(), serviceOccurrences.Count(), $"Finish scheduling for {serviceOccurrences.Count()} maintenance service(s)"));
            }
            // This is the number of occurrences found, not the number of orders created;
            // cancellation or handled errors do not reduce it.
            return serviceOccurrences.Count();
        }

        /// <inheritdoc/>
        public int Schedule(long maintenanceObjectServiceId, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError)
        {
            // The active list is checked first because GetPolicies silently skips inactive ids, so
            // an unknown or inactive id throws here instead of returning 0.
            var maintenanceObjectService = LoadObjectServices().SingleOrDefault(x => x.MaintenanceObjectServiceId == maintenanceObjectServiceId) ?? throw new System.ArgumentException("Maintenance service is inactive");
            // No end date is given, so the next occurrence is taken however far ahead it falls,
            // limited only by the recurrence's own effective end.
            var serviceOccurrences = this.serviceSchedule.GetNextServiceOccurrences(
                new long[] { maintenanceObjectServiceId },
                this.startDate,
                null,
                excludeExisting: true);
            // Runs without cancellation or progress; failures go to handleOccurrenceError or are
            // rethrown.
            this.GenerateServiceOccurrences(serviceOccurrences, new[] { maintenanceObjectService }, System.Threading.CancellationToken.None, null, handleOccurrenceError);
            // SingleOrDefault above accepts only one matching row, and GetPolicies uses the same
            // joins and active filters. So this is 0 or 1.
            return serviceOccurrences.Count();
        }

        /// <inheritdoc/>
        public int CheckMissingOccurrences(CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange, bool createMissingOccurrences, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError)
        {
            var maintenanceObjectServices = LoadObjectServices();
            // Validation works per maintenance object, so duplicate object ids from several
            // assignments are collapsed.
            var maintenanceObjectIds = maintenanceObjectServices.Select(x => x.MaintenanceObjectId).Distinct().ToList();

            if (progressChange != null)
            {
                progressChange(new ProgressEventArgs(0, maintenanceObjectIds.Count, $"Validating {maintenanceObjectIds.Count} maintenance object(s) for missing occurrences"));
            }

            var validationDays = Constants.CustomerServices.Registry.MaintenanceServiceScheduleValidationDays.Value;
            // A value below 1 only logs a warning and the check still runs. For example, 0 gives a
            // window of just today.
            if (validationDays < 1)
            {
                trace.Warning1("Validation of maintenance object service(s) for missing occurrences is disabled");
            }

            var repairService = new ServiceOccurrenceValidationService(this.portal);
            // The window uses the local DateTime.Today, not the portal server date from the
            // constructor. Result blocks until each task completes.
            var calculatedOccurrences = repairService.CalculateOccurrences(maintenanceObjectIds, DateTime.Today.AddDays(-validationDays), DateTime.Today).Result;
            var generatedOccurrences = repairService.LoadExistingOccurrences(maintenanceObjectIds, DateTime.Today.AddDays(-validationDays), DateTime.Today).Result;
            // An occurrence counts as missing when no stored occurrence has the same assignment id
            // and index; dates are not compared. For example, calculated (7, 3) and (7, 4) against
            // stored (7, 3) leave only (7, 4).
            var missingOccurrences = calculatedOccurrences
                .Where(s => !generatedOccurrences.Any(g => g.MaintenanceObjectServiceId == s.ServiceOccurrence.ServiceAssignmentId && g.Index == s.ServiceOccurrence.Index))
                .ToList();

            if (!missingOccurrences.Any())
            {
                if (progressChange != null)
                {
                    progressChange(new ProgressEventArgs(0, maintenanceObjectIds.Count, $"Validation for missing maintenance object service for occurrences successfully completed: no missing occurrences"));
                }
                return 0;
            }
            if (progressChange != null)
            {
                progressChange(new ProgressEventArgs(0, missingOccurrences.Count, $"Validation for missing maintenance object service for occurrences: {missingOccurrences.Count} missing occurrences"));
            }
            // When createMissingOccurrences is false this only counts, and the count is returned
            // either way. Each missing occurrence's assignment id must be in the loaded active
            // list, or the dictionary lookup in GenerateServiceOccurrences throws
            // KeyNotFoundException.
            if (createMissingOccurrences)
            {
                this.GenerateServiceOccurrences(missingOccurrences.Select(x => x.ServiceOccurrence), maintenanceObjectServices, cancellationToken, progressChange, handleOccurrenceError);
            }
            return missingOccurrences.Count;
        }

        /// <summary>
        /// Runs a fresh query on every call; nothing is cached between entry points.
        /// </summary>
        private IReadOnlyList<MaintenanceObjectServiceData> LoadObjectServices()
        {
            string sql = @"SELECT MaintenanceObjectService_ID,
MaintenanceObject_Name,
MaintenanceService_ID,
MaintenanceService_Name,
MaintenanceObject_ID
FROM terpMaintenanceObjectsServices
JOIN terpMaintenanceObjects ON MaintenanceObject_ID = MaintenanceObjectService_MaintenanceObject_ID
JOIN terpMaintenanceServices ON MaintenanceService_ID = MaintenanceObjectService_MaintenanceService_ID
WHERE MaintenanceObjectService_Active = 1 AND MaintenanceService_Active = 1 AND MaintenanceObject_Active = 1";

            return this.portal.GetTable(sql)
                .GetTableRows()
                .Select(r => new MaintenanceObjectServiceData
                {
                    ServiceId = r.AsInt64("MaintenanceService_ID"),
                    ServiceName = r.AsString("MaintenanceService_Name"),
                    MaintenanceObjectId = r.AsInt64("MaintenanceObject_ID"),
                    MaintenanceObjectName = r.AsString("MaintenanceObject_Name"),
                    MaintenanceObjectServiceId = r.AsInt64("MaintenanceObjectService_ID")
                })
                .ToList();
        }


        /// <summary>
        /// Creates one service order per occurrence, in enumeration order. The sequence is
        /// enumerated twice: once for the count and once for the loop.
        /// </summary>
        private void GenerateServiceOccurrences(IEnumerable<ServiceOccurrenceData> serviceOccurrences, IReadOnlyList<MaintenanceObjectServiceData> maintenanceObjectServices, CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError)
        {
            int totalCount = serviceOccurrences.Count();
            int index = 0;

            // ToDictionary throws on a duplicate assignment id. The lookup below throws
            // KeyNotFoundException, outside the try, for an occurrence whose assignment is not in
            // the list.
            var dictionary = maintenanceObjectServices.ToDictionary(x => x.MaintenanceObjectServiceId);
            foreach (var serviceOccurrence in serviceOccurrences)
            {
                // Checked before each item, so an order already in progress finishes and the
                // remaining occurrences are skipped without an error.
                if (cancellationToken.IsCancellationRequested)
                {
                    break;
                }
                var service = dictionary[serviceOccurrence.ServiceAssignmentId];
                if (progressChange != null)
                {
                    // index is the number already processed; for example, the first of five
                    // reports 0 of 5.
                    progressChange(new ProgressEventArgs(index, totalCount, $"Processing service [{service.ServiceName}] for [{service.MaintenanceObjectName}]"));
                }
                try
                {
                    serviceGenerator.CreateServiceOrder(serviceOccurrence);
                }
                catch (Exception exception)
                {
                    // Every failure is traced whether or not a handler is given.
                    trace.Error1(exception, $"Error on scheduling service for maintenance service [{serviceOccurrence.ServiceAssignmentId}]");
                    if (handleOccurrenceError != null)
                    {
                        // The reported data is built from the occurrence itself, so the object and
                        // service names stay unset. Reporting lets the loop go on to the next
                        // occurrence.
                        handleOccurrenceError(new ScheduleOccurrenceErrorEventArgs
                        {
                            Exception = exception,
                            Date = serviceOccurrence.Date,
                            Data = new MaintenanceObjectServiceData
                            {
                                MaintenanceObjectId = serviceOccurrence.ServiceTargetId,
                                MaintenanceObjectServiceId = serviceOccurrence.ServiceAssignmentId,
                                ServiceId = serviceOccurrence.ServiceId
                            }
                        });
                    }
                    else
                    {
                        // Rethrows the original exception and ends the loop, leaving the remaining
                        // occurrences unprocessed.
                        throw;
                    }
                }

                // Failed occurrences are counted too, so progress advances for every handled item.
                index++;
            }
        }
    }

    /// <summary>
    /// Maintenance service data
    /// </summary>
    public class MaintenanceObjectServiceData
    {
        /// <summary>
        /// Id of maintenance object's service - ther service instance
        /// </summary>
        public long MaintenanceObjectServiceId { get; set; }

        /// <summary>
        /// Id of maintenance object 
        /// </summary>
        public long MaintenanceObjectId { get; set; }

        /// <summary>
        /// Maintenance object name
        /// </summary>
        public string MaintenanceObjectName { get; set; }

        /// <summary>
        /// Maintenance service id
        /// </summary>
        public long ServiceId { get; set; }

        /// <summary>
        /// Name of the maintenance service
        /// </summary>
        public string ServiceName { get; set; }
    }
}
