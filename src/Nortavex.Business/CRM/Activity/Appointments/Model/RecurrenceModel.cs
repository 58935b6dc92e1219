/*
 * Immutable pairing of an item id, its assignee id and a recurrence pattern, all fixed at
 * construction and exposed through get-only properties.
 */
using Nortavex.ObjectModel;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public class RecurrenceModel
    {
        public ItemUniqueId Id { get; }
        public ItemUniqueId AssigneeId { get; }
        public Nortavex.Business.Recurrence.Recurrence RecurrencePattern { get; }
        public RecurrenceModel(ItemUniqueId id, ItemUniqueId assigneeId, Nortavex.Business.Recurrence.Recurrence pattern)
        {
            Id = id;
            AssigneeId = assigneeId;
            RecurrencePattern = pattern;
        }
    }
}
