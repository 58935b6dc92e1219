/*
 * Returns recurrence unique ids mapped from long ids, one entry per key.
 */
using System.Collections.Generic;

using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    public interface IEmployeeRecurrenceResolver
    {
        IDictionary<long, ItemUniqueId> GetEmployeeRecurrenceIds();
    }
}
