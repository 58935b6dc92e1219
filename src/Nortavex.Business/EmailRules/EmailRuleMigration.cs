/*
 * Migrates every row of the old email rule table into a new EmailRule item. For each row it
 * creates the rule, sets its email account and initializes it. It then resolves the row's
 * condition and action ids to GUIDs and runs the matching converters from two GUID-keyed maps
 * built once in the constructor. The converters fill the condition expression, activate one action
 * and name the rule, after which the rule is saved and closed. Progress goes out through
 * OnProgressChanged after each row.
 */
using System;
using System.Collections.Generic;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.Rule;
using System.Linq;

namespace Nortavex.Business.EmailRules
{
    public class EmailRuleMigration
    {
        /// <summary>
        /// Optional: each call is null-checked, so the migration also runs without a listener.
        /// </summary>
        public Action<ProgressEventArgs> OnProgressChanged;

        private readonly Portal portal;

        /// <summary>
        /// Column names of the old rule table that the converters read.
        /// </summary>
        private const string FieldNameForId = "EmailRuleOld_ID";
        private const string FieldNameForConditionId = "EmailRuleOld_Rule_ID";
        private const string FieldNameForPriority = "EmailRuleOld_EmailPriority_ID";
        private const string FieldNameForRule = "EmailRuleOld_Rule";
        private const string FieldNameForAccountEmailId = "EmailRuleOld_EmailAccount_ID";
        private const string FieldNameForActionId = "EmailRuleOld_Action_ID";
        private const string FieldNameForProjectId = "EmailRuleOld_Project_ID";
        private const string FieldNameForEmployeeId = "EmailRuleOld_Personnel_ID";
        private const string FieldNameForTeemId = "EmailRuleOld_Team_ID";
        private const string FieldNameForFlag = "EmailRuleOld_Email_Flag_Dimension_ID";

        private readonly IDictionary<string, Action<ITableRow, RuleInfo>> convertConditionActions;
        private readonly IDictionary<string, Action<ITableRow, RuleInfo>> convertActionsActions;

        public EmailRuleMigration(Portal portal)
        {
            this.portal = portal;

            this.convertConditionActions = this.GetConvertConditionActions();
            this.convertActionsActions = this.GetConvertActionsActions();
        }

        public void ConvertItems()
        {
            string query = "SELECT * FROM [dbo].[twofEmailRulesOld]";
            // All rows are loaded first so that the count is known for progress reporting.
            List<ITableRow> items = portal.GetTable(query).GetTableRows().ToList();
            if (items.IsEmpty())
            {
                // An empty table still reports completion, so a listener sees the run end.
                this.OnProgressChanged?.Invoke(new ProgressEventArgs(100d, "List of items was empty"));
                return;
            }

            foreach (var indexedItem in items.Select((item, index) => new { item, index }))
            {
                this.ConvertItem(indexedItem.item);
                // Reports the zero-based index against the last index: the row at index 4 of 10
                // reports 4 and 9.
                this.OnProgressChanged?.Invoke(new ProgressEventArgs(indexedItem.index, items.Count - 1, "Item was processed"));
            }

            this.OnProgressChanged?.Invoke(new ProgressEventArgs(100d, "List of items was processed"));
        }
        
        private void ConvertItem(ITableRow item)
        {
            // The finally closes the item even when conversion or Save throws. The exception still
            // leaves ConvertItems, so later rows are not converted while earlier ones stay saved.
            EmailRule emailRule = this.portal.CreateItem(EmailRuleConstants.EmailRuleBusinessObjectGuid, false) as EmailRule;
            try
            {
                emailRule.Properties["EmailRule_EmailAccount_ID"].Value = item[EmailRuleMigration.FieldNameForAccountEmailId];
                emailRule.InitEmailRule();

                var conditionId = Convert.ToInt64(item[FieldNameForConditionId]);
                var conditionGuid = this.portal.GetItemGUIDbyID(conditionId);
                // A GUID missing from its map throws KeyNotFoundException and ends the run at this
                // row.
                this.convertConditionActions[conditionGuid].Invoke(item, emailRule.EmailRuleInfo);

                var actionId = Convert.ToInt64(item[FieldNameForActionId]);
                var actionGuid = this.portal.GetItemGUIDbyID(actionId);
                this.convertActionsActions[actionGuid].Invoke(item, emailRule.EmailRuleInfo);

                emailRule.Save();
            }
            finally
            {
                emailRule.Close();
            }
        }

        #region Conditions

        /// <summary>
        /// Each condition converter overwrites Condition.Value with a filter expression built from
        /// the row.
        /// </summary>
        private IDictionary<string, Action<ITableRow, RuleInfo>> GetConvertConditionActions() => new Dictionary<string, Action<ITableRow, RuleInfo>>
        {
            { "af03429b-21fb-4a46-8654-66bd81536afd", this.ConvertPriorityCondition },
            { "4018ccf0-76fb-4e86-a816-45c8fe74bd72", this.ConvertSenderCondition },
            { "dbc40bd0-516e-4427-9191-c3139835a97e", this.ConvertSubjectCondition },
            { "bd921fef-3caa-4682-a3d3-b18165199f77", this.ConvertBodyCondition },
        };

        private void ConvertPriorityCondition(ITableRow item, RuleInfo info)
        {
            var priorityItemId = Convert.ToInt64(item[FieldNameForPriority]);
            // An item id of 123 gives [Priority] = '123'.
            info.Condition.Value = string.Format("[{0}] = '{1}'", "Priority", priorityItemId);
        }

        private void ConvertSenderCondition(ITableRow item, RuleInfo info)
        {
            // The rule column holds senders separated by ';', and each becomes a Contains test
            // joined with Or. 'a@x;b@y' gives Contains([Sender], 'a@x') Or Contains([Sender],
            // 'b@y'). An empty part, such as one after a trailing ';', becomes Contains([Sender],
            // ?). Single quotes are doubled.
            var senders = item[FieldNameForRule]?.ToString().Split(';');
            info.Condition.Value = string.Join(" Or ", senders.Select(i => $"Contains([Sender], {(i.IsEmpty() ? "?" : $"'{i.Replace("'", "''")}'")})")); 
        }

        private void ConvertSubjectCondition(ITableRow item, RuleInfo info)
        {
            var subject = item[FieldNameForRule]?.ToString();
            // Same scheme as the sender with a single value: an empty subject yields
            // Contains([Subject], ?).
            info.Condition.Value = $"Contains([Subject], {(subject.IsEmpty() ? "?" : $"'{subject.Replace("'", "''")}'")})";
        }

        private void ConvertBodyCondition(ITableRow item, RuleInfo info)
        {
            var body = item[FieldNameForRule]?.ToString();
            info.Condition.Value = $"Contains([Body], {(body.IsEmpty() ? "?" : $"'{body.Replace("'", "''")}'")})";
        }

        #endregion

        #region Actions

        /// <summary>
        /// Each action converter activates one entry of the rule's action list, found by id; First
        /// throws if it is absent. It then stores the old value and names the rule after it.
        /// </summary>
        private IDictionary<string, Action<ITableRow, RuleInfo>> GetConvertActionsActions() => new Dictionary<string, Action<ITableRow, RuleInfo>>
        {
            { "9c83aa16-3afe-425f-b04e-d3c4ceb64838", this.ConvertAssignProject },
            { "84f293b7-1973-4f64-b33d-0c452dadb950", this.ConvertAssignEmployee },
            { "f71ac9e4-9f37-493b-82af-4ea26882a5bb", this.ConvertAssignTeam },
            { "1543c499-8a3a-4d8d-b062-3e3533c0ab07", this.ConvertAssignFlag },
            { "fb43c99b-d945-4c2c-971f-526b2779fed4", this.ConvertAssignIdentifiers },
        };

        private void ConvertAssignProject(ITableRow item, RuleInfo info)
        {
            var action = info.Actions.First(i => i.Id == EmailRuleConstants.Action.AssignProject.Id);
            action.IsActive = true;

            var projectId = Convert.ToInt64(item[FieldNameForProjectId]);
            // A stored id of 0 means no target: Values stays null while the action is still
            // activated.
            action.Values = projectId == 0 ? null : new object[] { projectId };

            // The name appends the cached medium text of the assigned item.
            info.Name = "Assign the project: " + (action.Values.IsEmpty() ? string.Empty : this.portal.Cache.GetItemTextMedium(action.Values.Cast<long>().First()));
        }

        private void ConvertAssignEmployee(ITableRow item, RuleInfo info)
        {
            var action = info.Actions.First(i => i.Id == EmailRuleConstants.Action.AssignEmployee.Id);
            action.IsActive = true;

            var employeeId = Convert.ToInt64(item[FieldNameForEmployeeId]);
            action.Values = employeeId == 0 ? null : new object[] { employeeId };

            info.Name = "Assign the employee: " + (action.Values.IsEmpty() ? string.Empty : this.portal.Cache.GetItemTextMedium(action.Values.Cast<long>().First()));
        }

        private void ConvertAssignTeam(ITableRow item, RuleInfo info)
        {
            var action = info.Actions.First(i => i.Id == EmailRuleConstants.Action.AssignTeam.Id);
            action.IsActive = true;

            var teamId = Convert.ToInt64(item[FieldNameForTeemId]);
            action.Values = teamId == 0 ? null : new object[] { teamId };

            info.Name = "Assign the team: " + (action.Values.IsEmpty() ? string.Empty : this.portal.Cache.GetItemTextMedium(action.Values.Cast<long>().First()));
        }

        private void ConvertAssignFlag(ITableRow item, RuleInfo info)
        {
            var action = info.Actions.First(i => i.Id == EmailRuleConstants.Action.AssignFlag.Id);
            action.IsActive = true;

            var itemId = Convert.ToInt64(item[FieldNameForFlag]);
            action.Values = itemId == 0 ? null : new object[] { itemId };

            info.Name = "Assign the flag: " + (action.Values.IsEmpty() ? string.Empty : this.portal.Cache.GetItemTextMedium(action.Values.Cast<long>().First()));
        }

        private void ConvertAssignIdentifiers(ITableRow item, RuleInfo info)
        {
            var action = info.Actions.First(i => i.Id == EmailRuleConstants.Action.AssignGlobalTags.Id);
            action.IsActive = true;

            // Global identifiers come from the additional relations of the old rule's own id
            // rather than from a column, so one rule can carry several.
            var query = $"SELECT ID = ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID = {item[FieldNameForId]}";
            long[] ids = this.portal.GetTable(query).GetTableRows().Select(i => Convert.ToInt64(i["ID"])).ToArray();
            action.Values = ids.IsEmpty() ? null : ids.Cast<object>().ToArray();

            // All related items' texts are joined with ', '. With no relations, Values is null and
            // the name ends right after the colon.
            info.Name = "Assign the global identifiers: " + (ids.IsEmpty() ? string.Empty : string.Join(", ", ids.Select(v => this.portal.Cache.GetItemTextMedium(v))));
        }

        #endregion
    }
}
