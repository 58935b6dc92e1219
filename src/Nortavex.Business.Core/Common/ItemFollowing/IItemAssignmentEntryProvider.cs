/*
 * Declares listing item assignment entries and checking whether a BOID allows assignment events.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Common.ItemFollowing
{
    public interface IItemAssignmentEntryProvider
    {
        IEnumerable<ItemAssignmentEntry> GetEntries();

        bool BusinessObjectAllowsAssignmentEvents(long boid);
    }
}
