/*
 * Takes over the campaign-target part of moving an account's or a contact's relations to another
 * record. A table of entries keyed by business object Guid, table and column decides which moves
 * it handles. For a matching move, each target of the old record is deleted when the new record
 * already has a target in the same project. Otherwise the target is repointed to the new record
 * through the item save. All changes are queued in the caller's DBScript.
 */
using System;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants.Accounts.Objects;
using static Nortavex.Business.Constants.Projects.Objects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignTargetMoveRelationHandler : IMoveRelationHandler
    {
        private readonly Portal portal;

        /// <summary>
        /// Each entry holds a function that gets the script, table, column, new id and old id, and
        /// reports whether it handled the move.
        /// </summary>
        private readonly (string businessObjectGuid, string tableName, string columnName, Func<DBScript, string, string, long, long, bool> executeFunction)[] especiallyProcessedItems;

        public CampaignTargetMoveRelationHandler(Portal portal)
        {
            this.portal = portal;

            // Both entries use the same function and differ only in the business object and the
            // column being moved.
            especiallyProcessedItems = new[]
            {
                (Account.Guid, "terpCampaignTargets", "CampaignTarget_Account_ID", (Func<DBScript, string, string, long, long, bool>) RemoveDuplicateForCampaignTarget),
                (Contact.Guid, "terpCampaignTargets", "CampaignTarget_AccountContact_ID", RemoveDuplicateForCampaignTarget)
            };
        }

        /// <summary>
        /// string.Equals here is ordinal and case-sensitive, so all three names must match exactly.
        /// </summary>
        public bool IsApplicable(string businessObjectGuid, string tableName, string columnName)
        {
            return especiallyProcessedItems.Any(x => x.businessObjectGuid.Equals(businessObjectGuid) && x.tableName.Equals(tableName) && x.columnName.Equals(columnName));
        }

        public bool TryExecute(DBScript dbs, string guid, string tableName, string columnName, long newID, long oldId)
        {
            var foundMigrator = especiallyProcessedItems.Where(x => x.businessObjectGuid.Equals(guid) && x.tableName.Equals(tableName) && x.columnName.Equals(columnName)).Select(c => c.executeFunction).FirstOrDefault();

            // Returns false when no entry matches or when the matched function returns false.
            return foundMigrator?.Invoke(dbs, tableName, columnName, newID, oldId) == true;
        }

        private bool RemoveDuplicateForCampaignTarget(DBScript dbs, string tableName, string columnName, long newId, long oldId)
        {
            // The table and column come from the matched entry, because this function is reached
            // only through TryExecute. The first query reads the new record's targets and the
            // second reads the old record's.
            var sqlSelects = new[]
            {
                $"select [CampaignTarget_ID], [CampaignTarget_Project_ID] from {tableName} where {columnName} = {newId}",
                $"select [CampaignTarget_ID], [CampaignTarget_Project_ID] from {tableName} where {columnName} = {oldId}"
            };


            var tables = portal.GetTables(sqlSelects);
            var campaignTargetsForNew = tables[0];
            var campaignTargetsForOld = tables[1];

            // If either record has no targets there is no duplicate to resolve, so false is
            // returned and nothing is queued.
            if (campaignTargetsForNew.Rows.Count == 0 || campaignTargetsForOld.Rows.Count == 0)
            {
                return false;
            }

            // This holds the project ids of the new record's targets. For example, old targets in
            // projects 7 and 9 against new targets in 7 and 12 delete the project-7 target and
            // move the project-9 one.
            var newProjects = campaignTargetsForNew.GetTableRows().Select(c => c.AsInt64("CampaignTarget_Project_ID")).ToHashSet();
            for (int i = 0; i < campaignTargetsForOld.Rows.Count; i++)
            {
                // A null value is read as 0 here.
                var oldProjectId = campaignTargetsForOld.GetValue(i, "CampaignTarget_Project_ID") != null
                    ? Convert.ToInt64(campaignTargetsForOld.GetValue(i, "CampaignTarget_Project_ID"))
                    : 0;
                var oldCampaignTargetId = campaignTargetsForOld.GetValue(i, "CampaignTarget_ID") != null
                    ? Convert.ToInt64(campaignTargetsForOld.GetValue(i, "CampaignTarget_ID"))
                    : 0;

                if (newProjects.Contains(oldProjectId))
                {
                    // The delete is queued in the same script, including the target's linked
                    // activities and documents.
                    var deleteService = new CampaignTargetDeleteService();
                    deleteService.DeleteCampaignTargetToDbScript(new System.Collections.Generic.List<long>{oldCampaignTargetId}, dbs);
                }
                else
                {

                    // The item is opened through the portal but saved into the script, and it is
                    // closed in finally even if setting or saving throws.
                    CampaignTarget campaignTargetItem = portal.OpenTypedItem<CampaignTarget>(oldCampaignTargetId, Constants.Projects.Objects.CampaignTarget.Id);
                    try
                    {
                        campaignTargetItem.Properties[columnName].Value = newId;
                        // Flags the save as part of a relation move; how this changes the save is
                        // decided inside CampaignTarget.
                        campaignTargetItem.IsExecuteMoveRelation = true;
                        campaignTargetItem.SaveAndCloseToDBScript(dbs);
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(campaignTargetItem);
                    }

                }
            }

            // Returns true once both records had targets, whichever branch each old target took.
            return true;
        }
    }
}
