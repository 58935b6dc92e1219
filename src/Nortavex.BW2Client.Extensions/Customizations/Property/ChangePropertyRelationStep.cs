/*
 * Points a string property of a business object definition at another business object or business
 * object group by setting its BrowseGUID. CanApply requires a string property and a GUID that
 * names an existing business object or group in the portal configuration. IsApplied compares the
 * stored BrowseGUID with the target.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyRelationStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string guid;

        public ChangePropertyRelationStep(long businessObjectId, string propertyName, string guid)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.guid = guid;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            prop.BrowseGUID = guid;
            businessObject.UpdateProperty(prop);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // currently, we only support string properties
            if (businessObject.GetPropertyByName(propertyName).DataType !=
                BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            {
                return false;
            }

            // check if relation business object/object group exist
            if (!businessObject.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(guid) &&
                !businessObject.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(guid))
            {
                return false;
            }

            return true;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Ordinal and case-sensitive, so a GUID stored with different letter case is not
            // treated as applied, and Apply runs again when CanApply allows it.
            return string.Equals(businessObject.GetPropertyByName(propertyName).BrowseGUID, guid);
        }

        public override string ToString()
        {
            return $"Change relation for [{propertyName}] to [{guid}]";
        }
    }
}
