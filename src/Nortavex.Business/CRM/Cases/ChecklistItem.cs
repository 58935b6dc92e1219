/*
 * Checklist entries under a support request case. A newly created entry takes its case from its
 * parent, and every entry gets its status choices from ChecklistItemStatus. Entries generated from
 * a maintenance task, marked by a non-empty MaintenanceTask_ID, get their name, case and
 * maintenance object locked and cannot be reordered or deleted through a normal delete. No entry
 * can be reordered while its parent support request is closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using static Nortavex.Business.Constants;
using Nortavex.BW2Client.Extensions;
using BusinessSuiteCase = OblaTec.BusinessSuite.Cases.CaseBase;
using SupportRequestCase = OblaTec.BusinessSuite.Cases.SupportRequest;

namespace Nortavex.Business.CRM.Cases
{
    public class ChecklistItem : BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            // Only new items (ID 0) take their case from the parent; existing items keep the
            // stored case.
            if (ID == 0)
            {
                // When the parent is not a support request, the as-cast yields null and the case
                // is left unset.
                var ParentCase = Parent as SupportRequestCase;
                if (ParentCase != null)
                    Properties["ChecklistItem_Case_ID"].Value = ParentCase.ID;
            }

            // The status list is filled for both new and existing items.
            Properties["ChecklistItem_Status"].SetListItemsFromEnum(typeof(ChecklistItemStatus));
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            // A set task id marks an item as generated from a maintenance task.
            if (!Properties["ChecklistItem_MaintenanceTask_ID"].IsEmpty)
            {
                foreach (var checklistItem in notEditablePropertiesForGeneratedChecklistItem)
                {
                    Properties[checklistItem].ReadOnly = true;
                }
            }
        }

        /// <summary>
        /// Shared by all instances; these properties become read-only on generated items.
        /// </summary>
        private static readonly HashSet<string> notEditablePropertiesForGeneratedChecklistItem = new HashSet<string>
        {
            "ChecklistItem_Name",
            "ChecklistItem_Case_ID",
            "ChecklistItem_MaintenanceObject_ID"
        };

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            // Only node-order changes are checked here; every other property goes straight to the
            // base validation.
            if (sender.Name == "ChecklistItem_NodeOrder")
            {
                //cannot be edited on closed Service
                if (Parent is SupportRequestCase supportRequest &&
                    supportRequest.Properties["Case_Status_Dimension_ID"].ValueAsInt64 == Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id)
                {
                    throw new LocalizableException(
                        "checklistEditError", 
                        "The checklist cannot be edited because the service status is 'Completed'");
                }
                // Checked after the closed-status check, so a generated item on a closed case
                // reports the status message.
                if (!Properties["ChecklistItem_MaintenanceTask_ID"].IsEmpty)
                {
                    throw new LocalizableException(
                        "ErrorOnChangingOrderAutomaticallyCreatedChecklist",
                        "Only manually created checklists can be reordered");
                }

            }
            // Reached only when neither rule threw.
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);
        }

        public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
        {
            // Unchecked and hard deletes skip the manual-only rule and go straight to the base
            // handler.
            if(DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
            {
                ReflectionInfo.InvokeBaseClass();
                return;
            }

            // Single throws unless exactly one row matches ItemID; the task id read here is
            // compared with 0 below, which counts as manually created.
            var checklistId = DeleteInfo.Portal.GetTableNoCacheUpdate(
                    $"SELECT ChecklistItem_MaintenanceTask_ID FROM terpChecklistItems WHERE ChecklistItem_ID = {ItemID}")
                .GetTableRows().Select(r => r.AsInt64("ChecklistItem_MaintenanceTask_ID")).Single();

            if (checklistId != 0)
            {
                throw new LocalizableException(
                    "ErrorOnDeletingAutomaticallyCreatedChecklist",
                    "Only manually created checklists can be deleted");
            }

            // The base delete runs only for manually created items.
            ReflectionInfo.InvokeBaseClass();
        }
    }
}
