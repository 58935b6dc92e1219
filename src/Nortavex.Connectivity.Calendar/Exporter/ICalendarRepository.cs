using System.Collections.Generic;
using Nortavex.Business.CRM.Activity;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.Calendar.Exporter
{
    /// <summary>
    /// Repository for Portal Calendar Items 
    /// </summary>
    public interface ICalendarRepository
    {
        /// <summary>
        /// Load calendar items using given settings.
        /// </summary>
        /// <param name="settings">Filter settings</param>
        IEnumerable<PortalCalendarItem> LoadPortalCalendarItems(CalendarExportSettings settings);

        /// <summary>
        /// Load single calendar item by unique id
        /// </summary>
        /// <param name="uniqueId">Unique Id</param>
        PortalCalendarItem LoadPortalCalendarItem(ItemUniqueId uniqueId);
    }
}
