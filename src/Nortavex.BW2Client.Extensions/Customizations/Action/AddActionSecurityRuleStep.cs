/*
 * Grants a role an access restriction on an existing action by adding a row to the action's
 * security role table. CanApply refuses menu-structure actions, roles the portal cache cannot
 * resolve and roles that already have a row. Apply switches security on when needed, appends one
 * row and saves the action. IsApplied finds the role's row and compares its access and SQL
 * statement with the requested ones.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;
using static OblaTec.BW2Browser.BusinessObjects.BusinessItem;

namespace Nortavex.BW2Client.Extensions.Customizations.Action
{
    public class AddActionSecurityRuleStep : IBusinessObjectCustomizationStep
    {
        public AddActionSecurityRuleStep(long businessObjectId, string key, string roleGuid,SecurityRestriction securityRestriction, string sqlStatement, string roleName)
        {
            Id = businessObjectId;
            this.key = key;
            this.roleGuid = roleGuid;
            this.securityRestriction = securityRestriction;
            this.sqlStatement = sqlStatement;
            this.roleName = roleName;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            if (actionData.SecurityEnabled == false)
                actionData.SecurityEnabled = true;

            var sr = actionData.SecurityRoles;
             
            // One row is added and the last row index is filled, so rows for other roles stay
            // untouched.
            sr.Rows.Add(1);
            sr.SetValue(sr.RowCount - 1, "Role_Guid", roleGuid);
            sr.SetValue(sr.RowCount - 1, "Access", securityRestriction);
            sr.SetValue(sr.RowCount - 1, "SQLStatement", sqlStatement);

            // The modified table is assigned back so the action data carries it into UpdateAction.
            actionData.SecurityRoles = sr;
            businessObject.UpdateAction(actionData);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);

            // in action group menu it is not possible to set action security rules,
            // so need to skip it and return CanApply = false.
            if (actionData.Type == ActionInfo.ActionType.MenuStructure)
                return false;

            // A lookup result of 0 is treated as the role not being found, so an unknown role guid
            // blocks the step.
            if (businessObject.Portal.Cache.get_LookupItemID(RoleBusinessObjectGuid, this.roleGuid, "[{Item_Guid}]") == 0)
                return false;

            // Role guids are compared case-insensitively, and an existing row for the role blocks
            // adding another.
            return
                 !DataTableProviderHelper.GetTableRows(actionData.SecurityRoles)
                    .Where(r => string.Equals(roleGuid, r.AsString("Role_Guid"), StringComparison.InvariantCultureIgnoreCase))
                    .Any();

        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            var actionData = businessObject.GetActionByKey(key);
            if (actionData.SecurityEnabled == false)
                return false;

            // SingleOrDefault throws if two rows match the role; CanApply's check keeps Apply from
            // adding a second one.
            var securityRoleTableRow = DataTableProviderHelper.GetTableRows(actionData.SecurityRoles)
                .Where(r => string.Equals(roleGuid, r.AsString("Role_Guid"), StringComparison.InvariantCultureIgnoreCase))
                .SingleOrDefault();

            if (securityRoleTableRow == null)
                return false;


            return
                string.Equals(roleGuid, securityRoleTableRow.AsString("Role_Guid"), StringComparison.InvariantCultureIgnoreCase) &&
                (int)securityRestriction == securityRoleTableRow.AsInt32("Access") &&
                Nortavex.Utils.StringExtensions.EmptyOrEqual(sqlStatement, securityRoleTableRow.AsString("SQLStatement"), StringComparison.InvariantCultureIgnoreCase);
        }



        public override string ToString()
        {
            // Role name is used only for this text; the SQL statement is passed through TruncateTo
            // with a limit of 50.
            return String.Format("Add action [{0}] security: role [{1}] access [{2}] restriction [{3}]", key, roleName, securityRestriction, sqlStatement.TruncateTo(50, addEllipsis: true));
        }


        /// <summary>
        /// Passed as the business object guid to the cache lookup that resolves roleGuid to an item
        /// id.
        /// </summary>
        private const string RoleBusinessObjectGuid = "1c642167-1e80-4a0f-8524-7ddbf81bb0df";
        private readonly string key;
        private readonly string roleGuid;
        private readonly SecurityRestriction securityRestriction;
        private readonly string sqlStatement;
        private readonly string roleName;
    }
}
