/*
 * Schedules maintenance object services: one service by id, all services, or a check for missing
 * occurrences with a flag to create them. Each call returns an int and reports occurrence errors
 * through a callback. The bulk calls also take a cancellation token and a progress callback.
 */
namespace Nortavex.Business.CustomerServices.Scheduling
{
   using System;
   using System.Threading;

   public interface IMaintenanceServiceScheduler
   {
      int Schedule(long maintenanceObjectServiceId, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError);

      int ScheduleAll(CancellationToken cancellationToken, Action<Nortavex.ProgressEventArgs> progressChange, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError);

      int CheckMissingOccurrences(CancellationToken cancellationToken, Action<Nortavex.ProgressEventArgs> progressChange, bool createMissingOccurrences, Action<ScheduleOccurrenceErrorEventArgs> handleOccurrenceError);
   }
}
