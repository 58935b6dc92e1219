/*
 * Yields occurrence dates with their indexes for a date range, or the next occurrence from a start
 * date, optionally excluding existing ones.
 */
namespace Nortavex.Business.CustomerServices.Scheduling
{
   using System;
   using System.Collections.Generic;

   public interface ISchedulingPolicy
   {
      IReadOnlyList<OccurrenceDateAndIndex> GetOccurrences(DateTime startDate, DateTime endDate);

      OccurrenceDateAndIndex GetNextOccurrence(DateTime startDate, bool excludeExisting);
   }
}
