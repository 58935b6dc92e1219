/*
 * Computes service occurrence data for maintenance object services, for a single service id or for
 * a set of ids. The next-occurrence calls take an optional end date and an exclude-existing flag.
 * The range calls need both a start date and an end date.
 */
namespace Nortavex.Business.CustomerServices.Scheduling
{
   using System;
   using System.Collections.Generic;

   using OblaTec.BusinessSuite;

   public interface IServiceSchedule
   {
      ServiceOccurrenceData GetNextServiceOccurrence(long maintenanceObjectServiceId, DateTime startDate, DateTime? endDate, bool excludeExisting);

      /// <summary>
      /// Batch form of GetNextServiceOccurrence for several service ids, returned as a read-only
      /// list.
      /// </summary>
      IReadOnlyList<ServiceOccurrenceData> GetNextServiceOccurrences(IEnumerable<long> maintenanceObjectServiceIds, DateTime startDate, DateTime? endDate, bool excludeExisting);

      IReadOnlyList<ServiceOccurrenceData> GetServiceOccurrences(long maintenanceObjectServiceId, DateTime startDate, DateTime endDate);

      IReadOnlyList<ServiceOccurrenceData> GetServiceOccurrences(IEnumerable<long> maintenanceObjectServiceIds, DateTime startDate, DateTime endDate);
   }
}
