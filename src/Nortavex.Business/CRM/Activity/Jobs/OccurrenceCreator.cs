/*
 * Generates concrete occurrence items from a recurrence for a window that starts today and reaches
 * a configured number of days ahead. GetGenerationInterval reads the lead time from the registry
 * and clamps it to between 2 and 60 days. ProcessRecurrence opens the recurrence and asks it for
 * the occurrences inside that window. It saves them all through one transactional script and
 * closes the recurrence again even when something fails.
 */
using System;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    public class OccurrenceCreator
    {
        private const int MinOccurrenceGenerationLeadTimeDays = 2;
        private const int MaxOccurrenceGenerationLeadTimeDays = 60;

        private static readonly TraceSource ts = new TraceSource("Connectivity.Calendar");
        private readonly Portal portal;
        private ITimeService timeService;

        public OccurrenceCreator(Portal portal)
        {
            this.portal = portal;
            timeService = ContainerFactory.GetItem<ITimeService>();
        }

        public void ProcessRecurrence(ItemUniqueId recurrenceUniqueId)
        {
            DateTimeInterval interval = GetGenerationInterval();

            var recurrenceItem = portal.OpenTypedItem<RecurrenceBase>(recurrenceUniqueId.Id, recurrenceUniqueId.Boid);
            try
            {
                var items = ((IRecurrenceItem<BusinessItem>)recurrenceItem).CreateOccurrenceItems(interval.Start, interval.End);

                // Read marks are added only when the recurrence has an assignee and the first
                // generated item's business object tracks reads. The first item's setting is
                // applied to all of them, and with no items this is false.
                var trackReads = recurrenceItem.AssigneeUniqueId.IsEmpty == false && items.FirstOrDefault()?.BusinessObject.TrackReads == true;
                using (var transaction = portal.CreateTransactionalDBScript())
                {
                    foreach (var item in items)
                    {
                        item.SaveAndCloseToDBScript(transaction, false);

                        if (trackReads)
                        {
                            transaction.AddItemRead(item.UniqueId, recurrenceItem.AssigneeUniqueId.Id);
                        }
                    }

                    // All occurrences and their read marks are written together by this single
                    // Execute.
                    transaction.Execute();
                }

                // A recurrence that yields no items in the window is saved with an empty script
                // and leaves no log entry.
                if (items.Any())
                    ts.Information($"Created {items.Count} occurrences from recurrence {recurrenceItem.ID} for interval [{interval}].");
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(recurrenceItem);
            }
        }

        public DateTimeInterval GetGenerationInterval()
        {
            DateTime today = timeService.Today;
            int leadTimeDays = Constants.Activities.Registry.OccurrenceGenerationLeadTimeDays.Value;
            
            // Example: a setting of 0 becomes 2 and a setting of 90 becomes 60, each with a
            // warning. A setting of 14 is used as it is, giving an interval from today to today
            // plus 14 days.
            if (leadTimeDays < MinOccurrenceGenerationLeadTimeDays)
            {
                ts.Warning($"Overriding Occurrence Generation Lead Time setting {leadTimeDays} by minimal value {MinOccurrenceGenerationLeadTimeDays}");
                leadTimeDays = MinOccurrenceGenerationLeadTimeDays;
            }
            else if (leadTimeDays > MaxOccurrenceGenerationLeadTimeDays)
            {
                ts.Warning($"Overriding Occurrence Generation Lead Time setting {leadTimeDays} by maximum value {MaxOccurrenceGenerationLeadTimeDays}");
                leadTimeDays = MaxOccurrenceGenerationLeadTimeDays;
            }

            return new DateTimeInterval(today, today.AddDays(leadTimeDays));
        }
    }
}
