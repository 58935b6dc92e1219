/*
 * Deletes the activities of a master recurrence that start after the recurrence end date, then
 * clears block dates beyond that end date for the master and each of its attendee recurrences. The
 * activities are first queued in one delete info. That delete info is performed later inside the
 * same transactional script as the block-date cleanup, so both are executed together.
 */
using OblaTec.BusinessSuite.Recurrences;
using System.Diagnostics;
using System.Linq;
using Nortavex.Business.Recurrence;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using static Nortavex.BW2Client.Extensions.DataTableProviderHelper;
using BW2Browser = OblaTec.BW2Browser;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    public class OccurrenceRemover
    {
        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");
        private readonly BW2Browser.Portal portal;

        public OccurrenceRemover(BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Удаляет записи в календаре, у которых вышла за пределы даты окончания повторения.
        /// По таким записям ещё нужно удалить BlockDates.
        /// </summary>
        public void ProcessRecurrence(ItemUniqueId recurrenceUniqueId)
        {
            // Dates are compared as DATE, so an activity on the end day itself is kept whatever
            // its time. Open-ended recurrences, and a recurrence that has a master of its own,
            // return no rows.
            var sql = $@"SELECT Activity_ID, Activity_BOID
FROM terpActivities
JOIN terpRecurrences ON Recurrence_ID = Activity_Recurrence_ID
WHERE Activity_Recurrence_ID = {recurrenceUniqueId.Id}
AND Recurrence_NoEndDate = 0
AND Cast(Activity_DateStart AS DATE) > Cast(Recurrence_DateEnd AS DATE)
AND Recurrence_Master_Recurrence_ID IS NULL";
            var itemUniqueIdsToDelete = portal.GetTable(sql)
                    .GetTableRows()
                    .Select(r => new ItemUniqueId(r.AsInt64("Activity_ID"), r.AsInt64("Activity_BOID")))
                    .ToList();
            ts.Information($"Deleting {itemUniqueIdsToDelete.Count} items for recurrence {recurrenceUniqueId.Id}");
            using (var di = portal.CreateDeleteInfo(null))
            {
                // Every item queued in this batch carries this custom flag and is forced; the
                // batch is only performed later by PerformDeleteInfo inside the script.
                di.set_CustomItem("deletingrecurrence", 1);
                foreach (var itemUniqueId in itemUniqueIdsToDelete)
                {
                    di.SetForceDelete(itemUniqueId.Id);
                    di.DeleteItem(itemUniqueId);
                }

                // Returns the given recurrence plus one row per attendee recurrence whose master
                // it is; UNION drops identical rows.
                sql = $@"WITH tRecurrence AS (
SELECT Recurrence_ID, Recurrence_DateEnd, Recurrence_NoEndDate
FROM terpRecurrences
WHERE Recurrence_ID = {recurrenceUniqueId.Id}
)
, tAttendeeRecurrences AS (
SELECT attendeeRecurrences.Recurrence_ID, attendeeRecurrences.Recurrence_DateEnd, attendeeRecurrences.Recurrence_NoEndDate
FROM terpRecurrences attendeeRecurrences
JOIN tRecurrence masterRecurrence ON attendeeRecurrences.Recurrence_Master_Recurrence_ID = masterRecurrence.Recurrence_ID
)
SELECT * FROM tRecurrence
UNION
SELECT * FROM tAttendeeRecurrences";
                var recurrences = portal.GetTable(sql)
                    .GetTableRows()
                    .Select(r => (r.AsInt64("Recurrence_ID"), r.AsNullableDateTime("Recurrence_DateEnd"), r.AsBoolean("Recurrence_NoEndDate")))
                    .ToList();
                // A null end date counts as its own value, so a master with an end date and an
                // attendee with none logs an error; processing goes on regardless.
                var dates = recurrences.Select(x => x.Item2).Distinct().ToList();
                if (dates.Count > 1)
                    ts.Error($"Recurrence {recurrenceUniqueId.Id} has attendee recurrences with other end dates: [{string.Join(",", dates)}]");

                #region Удаляем блокировки в терминах, что выходят за пределы даты окончания повторения

                var recurrenceBlockDatesService = new RecurrenceBlockDatesService(portal);

                using (var script = portal.CreateTransactionalDBScript())
                {
                    // The delete info is performed even when nothing was queued, and block dates
                    // are cleared for every returned recurrence, attendee copies included, before
                    // the single Execute.
                    portal.PerformDeleteInfo(di, script);
                    foreach (var tuple in recurrences)
                    {
                        recurrenceBlockDatesService.DeletetBlockDatesAfterEndDate(script, tuple.Item1);
                    }

                    script.Execute();
                }

                #endregion
            }
        }
    }
}
