/*
 * Turns the maintenance tasks of one or more maintenance services into checklist items of a case
 * and writes every change into a DB script. The overload without a script opens a transactional
 * one, runs the four-argument overload and executes it. Conversion reads the highest node order
 * among the case's generated items, adds one new item per task after it, grouped by service in
 * task order, and then renumbers the manual items (no task id) to follow, keeping their relative
 * order. For example, with a maximum of 3 and two tasks, the new items get 4 and 5 and two manual
 * items get 6 and 7.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Business.CRM.Cases;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.CRM.Cases
{
    public class MaintenanceTaskToChecklistConverter : IMaintenanceTaskToChecklistConverter
    {
        private readonly Portal portal;

        public MaintenanceTaskToChecklistConverter(Portal portal)
        {
            this.portal = portal;
        }

        public void ConvertMaintenanceTasksToChecklist(
            ItemUniqueId caseUniqueId,
            long[] maintenanceServiceIds,
            ItemUniqueId maintenanceObjectUniqueId)
        {
            // All created and renumbered items are saved into one transactional script and
            // committed together by Execute.
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                ConvertMaintenanceTasksToChecklist(caseUniqueId, maintenanceServiceIds, maintenanceObjectUniqueId, dbs);
                dbs.Execute();
            }
        }

        public void ConvertMaintenanceTasksToChecklist(
            ItemUniqueId caseUniqueId,
            long[] maintenanceServiceIds,
            ItemUniqueId maintenanceObjectUniqueId,
            DBScript dbs)
        {
            // The starting order covers only generated items, because manual items are moved after
            // the new ones below.
            var nodeOrder = GetCheckListItemNodeOrder(caseUniqueId);
            foreach (var maintenanceTask in LoadChecklistItems(maintenanceServiceIds))
            {
                // Incremented before the item is created, so the first new item gets the maximum
                // plus one.
                nodeOrder ++;
                CreateCheckListItem(
                    maintenanceTask,
                    caseUniqueId,
                    maintenanceObjectUniqueId,
                    nodeOrder)
                    .SaveAndCloseToDBScript(dbs, false);
            }

            // Also runs when no tasks are loaded; the manual items are then numbered from the
            // maximum plus one.
            ChangeNodeOrderForManualItems(caseUniqueId, dbs, nodeOrder);
        }

        /// <summary>
        /// Ids are joined into the IN list, e.g. [3, 8] gives "3, 8"; every row becomes a
        /// NotStarted item, ordered by service and then by the task's node order.
        /// </summary>
        public IReadOnlyList<MaintenanceTaskChecklistItemData> LoadChecklistItems(long[] maintenanceServiceIds)
        {
            var maintenanceServicesWhere = string.Join(", ", maintenanceServiceIds);

            return portal.GetTable(
@"SELECT MaintenanceTask_ID,
MaintenanceTask_Flag_Dimension_ID,
MaintenanceTask_Priority_Dimension_ID,
MaintenanceTask_Name,
MaintenanceTask_MaintenanceService_ID
FROM terpMaintenanceTasks
WHERE MaintenanceTask_MaintenanceService_ID IN (" + maintenanceServicesWhere + @")
ORDER BY MaintenanceTask_MaintenanceService_ID, MaintenanceTask_NodeOrder")
                .GetTableRows()
                .Select(r => new MaintenanceTaskChecklistItemData
                {
                    FlagDimensionId = r.AsInt64("MaintenanceTask_Flag_Dimension_ID"),
                    PriorityDimensionId = r.AsInt64("MaintenanceTask_Priority_Dimension_ID"),
                    MaintenanceServiceId = r.AsInt64("MaintenanceTask_MaintenanceService_ID"),
                    MaintenanceTaskId = r.AsInt64("MaintenanceTask_ID"),
                    Name = r.AsString("MaintenanceTask_Name"),
                    Status = ChecklistItemStatus.NotStarted
                })
                .ToList();
        }

        /// <summary>
        /// Virtual, and it returns the item unsaved; the caller saves it into the script.
        /// </summary>
        protected virtual BusinessItem CreateCheckListItem(
            MaintenanceTaskChecklistItemData checklistItemData,
            ItemUniqueId caseUniqueId,
            ItemUniqueId maintenanceObjectUniqueId,
            double nextNodeOrder)
        {
            var checklistItem = portal.CreateItem(
                Constants.CustomerServices.Objects.ChecklistItem.Guid,
                false);

            checklistItem.Properties["ChecklistItem_Flag_Dimension_ID"].Value =
                checklistItemData.FlagDimensionId;

            checklistItem.Properties["ChecklistItem_Priority_Dimension_ID"].Value =
                checklistItemData.PriorityDimensionId;

            checklistItem.Properties["ChecklistItem_Name"].Value = checklistItemData.Name;

            checklistItem.Properties["ChecklistItem_Status"].Value = checklistItemData.Status;

            checklistItem.Properties["ChecklistItem_NodeOrder"].Value = nextNodeOrder;

            checklistItem.Properties["ChecklistItem_MaintenanceTask_ID"].Value =
                checklistItemData.MaintenanceTaskId;

            // An Id of 0 means the case has no database id yet, so the case reference is stored as
            // a ResolveID built from the unique id instead of a number.
            if (caseUniqueId.Id == 0)
            {
                checklistItem.Properties["ChecklistItem_Case_ID"].ManagedValue =
                    new ResolveID(caseUniqueId);
            }
            else
            {
                checklistItem.Properties["ChecklistItem_Case_ID"].Value =
                    caseUniqueId.Id;
            }

            // Unlike the case, the maintenance object is always set from its numeric Id.
            checklistItem.Properties["ChecklistItem_MaintenanceObject_ID"].Value =
                maintenanceObjectUniqueId.Id;
            
            return checklistItem;
        }

        private int GetCheckListItemNodeOrder(ItemUniqueId caseUniqueId)
        {
            // Only items with a task id count toward the maximum, so the order of manual items
            // does not affect where the new items start.
            var nodeOrder = Convert.ToInt32(portal.GetSQLValue(
                $"SELECT MAX(ChecklistItem_NodeOrder) FROM terpChecklistItems WHERE ChecklistItem_Case_ID = {caseUniqueId.Id} AND ChecklistItem_MaintenanceTask_ID IS NOT NULL"));
            return nodeOrder;
        }

        private void ChangeNodeOrderForManualItems(ItemUniqueId caseUniqueId, DBScript dbs, double nodeOrder)
        {
            // Manual items are read in their current order so the renumbering keeps their relative
            // sequence.
            var checkListItemsNotGeneratedDuringConvert = portal
                .GetTableNoCacheUpdate($@"
SELECT ChecklistItem_ID
FROM terpChecklistItems
WHERE ChecklistItem_Case_ID = {caseUniqueId.Id}
AND ChecklistItem_MaintenanceTask_ID IS NULL
ORDER BY ChecklistItem_NodeOrder");

            if (checkListItemsNotGeneratedDuringConvert.RowCount > 0)
            {
                foreach (var checkListItemRow in checkListItemsNotGeneratedDuringConvert.GetTableRows())
                {
                    BusinessItem checkListItem = null;
                    try
                    {
                       // Each item is opened as a business item and saved into the same script.
                       checkListItem= portal.Application.StartItem.OpenItem(checkListItemRow.AsInt64("ChecklistItem_ID"),
                            BusinessItem.OpenStyle.Normal, null);

                        // Paired with the increment below, each manual item gets the next number
                        // after the previous one.
                        checkListItem.Properties["ChecklistItem_NodeOrder"].Value = nodeOrder + 1;

                        checkListItem.SaveAndCloseToDBScript(dbs, false);

                        nodeOrder++;
                    }
                    finally
                    {
                        // Runs in finally so the item is closed even when the open or the save
                        // throws; the variable is still null if OpenItem failed.
                        BusinessItem.CloseItemIfOpen(checkListItem);
                    }
                }
            }
        }
    }
}
