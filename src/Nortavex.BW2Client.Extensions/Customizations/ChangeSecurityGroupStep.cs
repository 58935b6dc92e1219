/*
 * Moves a business object definition from one security group, identified by GUID, to another by
 * rewriting its SecurityGroupGuid property. The step applies only when the target group can be
 * found in the portal cache and the current group matches the expected original. The display name
 * is used only in ToString.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public class ChangeSecurityGroupStep : IBusinessObjectCustomizationStep
    {
        private const string SecurityGroupBusinessObjectGuid = "d171645c-c9f0-48e1-85b1-6f0153a7f492";

        private readonly string securityGroupGuid;
        private readonly string originalSecurityGroupGuid;
        private readonly string securityGroupName;

        public ChangeSecurityGroupStep(long businessObjectId, string securityGroupGuid, string originalSecurityGroupGuid,
            string securityGroupName)
        {
            Id = businessObjectId;
            this.securityGroupGuid = securityGroupGuid;
            this.originalSecurityGroupGuid = originalSecurityGroupGuid;
            this.securityGroupName = securityGroupName;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            businessObject.Properties["SecurityGroupGuid"].Value = securityGroupGuid;
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // Looks up the target GUID by its Item_Guid among the items of the business object
            // named by the constant. A result of 0 makes the step inapplicable, whatever the
            // current group is.
            if (businessObject.Portal.Cache.get_LookupItemID(SecurityGroupBusinessObjectGuid,
                securityGroupGuid, "[{Item_Guid}]", false) == 0L)
            {
                return false;
            }

            // The current group must equal the expected original, ignoring case, so a definition
            // already moved to some third group is left alone.
            return string.Equals(businessObject.Properties["SecurityGroupGuid"].ValueAsString,
                originalSecurityGroupGuid, StringComparison.InvariantCultureIgnoreCase);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Compares case-insensitively, so a stored GUID that differs only in letter case still
            // counts as applied.
            return string.Equals(businessObject.Properties["SecurityGroupGuid"].ValueAsString,
                securityGroupGuid, StringComparison.InvariantCultureIgnoreCase);
        }

        public override string ToString()
        {
            return $"Change security group to [{securityGroupName}]";
        }
    }
}
