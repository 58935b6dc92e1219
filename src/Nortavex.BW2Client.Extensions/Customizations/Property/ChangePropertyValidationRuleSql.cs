/*
 * Sets the validation SQL of one string property in a business object definition. CanApply accepts
 * only string properties, and IsApplied compares the stored statement with the target using
 * ordinal, case-sensitive equality.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyValidationRuleSql : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string validationRuleSql;

        public ChangePropertyValidationRuleSql(long businessObjectId, string propertyName, string validationRuleSql)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.validationRuleSql = validationRuleSql;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            // The changed property is passed back through UpdateProperty, as in the other property
            // steps.
            prop.ValidationRuleSQL = validationRuleSql;
            businessObject.UpdateProperty(prop);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            return businessObject.GetPropertyByName(propertyName).DataType ==
                   BusinessProperty.BusinessPropertyDataTypeEnum.tString;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            return businessObject.GetPropertyByName(propertyName).ValidationRuleSQL == validationRuleSql;
        }

        public override string ToString()
        {
            return $"Set validation rule for [{propertyName}] to [{validationRuleSql}]";
        }
    }
}
