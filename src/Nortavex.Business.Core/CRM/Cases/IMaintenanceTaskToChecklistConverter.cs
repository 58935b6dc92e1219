/*
 * Declares loading checklist item data for maintenance service ids, and converting those services'
 * tasks into a case's checklist tied to a maintenance object.
 */
using OblaTec.BW2Browser.Database;
using System.Collections.Generic;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Cases
{
    public interface IMaintenanceTaskToChecklistConverter
    {
        IReadOnlyList<MaintenanceTaskChecklistItemData> LoadChecklistItems(long[] maintenanceServiceIds);
        void ConvertMaintenanceTasksToChecklist(ItemUniqueId caseUniqueId, long[] maintenanceServiceIds, ItemUniqueId maintenanceObjectUniqueId);
        /// <summary>
        /// Same conversion as the overload above, but it takes the caller's DBScript.
        /// </summary>
        void ConvertMaintenanceTasksToChecklist(ItemUniqueId caseUniqueId, long[] maintenanceServiceIds, ItemUniqueId maintenanceObjectUniqueId, DBScript dbs);
    }
}
