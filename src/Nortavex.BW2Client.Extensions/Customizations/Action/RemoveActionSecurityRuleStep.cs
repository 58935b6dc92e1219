/*
 * Removes one role's entry from an action's security roles table, matching the Role_Guid column
 * ignoring case, and turns security off when no role rows remain. CanApply refuses menu-structure
 * actions, refuses a role the portal cache cannot resolve, and requires the role to be present in
 * the table. IsApplied is true once no row holds the role.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions.Customizations.Action {
    public class RemoveActionSecurityRuleStep:IBusinessObjectCustomizationStep {
        /// <summary>
        /// Passed to the portal cache lookup as the business object in which the role item is
        /// searched.
        /// </summary>
        private const string RoleBusinessObjectGuid = "1c642167-1e80-4a0f-8524-7ddbf81bb0df";
        private readonly string key;
        private readonly string roleGuid;
        private readonly string roleName;

        public long Id { get; }

        public RemoveActionSecurityRuleStep(long businessObjectId, string key, string roleGuid, string roleName) {
            Id = businessObjectId;
            this.key = key;
            this.roleGuid = roleGuid;
            this.roleName = roleName;
        }

        public void Apply(BusinessObjectBase businessObject) {
            var actionInfo = businessObject.GetActionByKey(key);
            var tbRoles = actionInfo.SecurityRoles;
            // GetRoleRow returns the first matching index or -1. Apply relies on CanApply having
            // found the role, and only the first matching row is deleted.
            int roleRow = GetRoleRow(tbRoles);
           
            tbRoles.DeleteRow(roleRow);
            actionInfo.SecurityRoles = tbRoles;

            // Once the last role is removed, security is disabled for the action as well.
            if (tbRoles.RowCount == 0)
                actionInfo.SecurityEnabled = false;
                
            businessObject.UpdateAction(actionInfo);
        }
        
        private int GetRoleRow(Table tbRoles) {
            for (int index = 0; index < tbRoles.RowCount; index++) {
                if (string.Equals(roleGuid, tbRoles.GetValueAsString(index, "Role_Guid"), StringComparison.InvariantCultureIgnoreCase))
                    return index;
            }
            return -1;
        }

        public bool CanApply(BusinessObjectBase businessObject) {
            var actionInfo = businessObject.GetActionByKey(key);

            if (actionInfo.Type == ActionInfo.ActionType.MenuStructure)
                return false;

            // A lookup result of 0 is treated as the role not existing.
            if (businessObject.Portal.Cache.get_LookupItemID(RoleBusinessObjectGuid, roleGuid, "[{Item_Guid}]") == 0)
                return false;

            return actionInfo.SecurityRoles.GetTableRows().Where(
                r => string.Equals(roleGuid, r.AsString("Role_Guid"), StringComparison.InvariantCultureIgnoreCase)).Any();
        }

        public bool IsApplied(BusinessObjectBase businessObject) {
            return !businessObject.GetActionByKey(key).SecurityRoles.GetTableRows().Where(
                r => string.Equals(roleGuid, r.AsString("Role_Guid"), StringComparison.InvariantCultureIgnoreCase)).Any();
        }
        
        public override string ToString() {
            return $"Remove action [{key}] security for role [{roleName}]";
        }
    }
}
