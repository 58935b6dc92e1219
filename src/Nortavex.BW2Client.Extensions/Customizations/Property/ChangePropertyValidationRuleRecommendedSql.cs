/*
 * Sets the recommended validation SQL of one string property in a business object definition.
 * CanApply checks only the property's data type, Apply writes the statement back through
 * UpdateProperty, and IsApplied compares the stored statement with the target.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyValidationRuleRecommendedSql : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string validationRuleRecommendedSql;

        public ChangePropertyValidationRuleRecommendedSql(long businessObjectId, string propertyName,
            string validationRuleRecommendedSql)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.validationRuleRecommendedSql = validationRuleRecommendedSql;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            prop.ValidationRuleRecommendedSQL = validationRuleRecommendedSql;
            businessObject.UpdateProperty(prop);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            return businessObject.GetPropertyByName(propertyName).DataType ==
                   BusinessProperty.BusinessPropertyDataTypeEnum.tString;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Uses ordinal, case-sensitive equality, so statements that differ only in case or
            // whitespace are not treated as applied.
            return businessObject.GetPropertyByName(propertyName).ValidationRuleRecommendedSQL ==
                   validationRuleRecommendedSql;
        }

        public override string ToString()
        {
            return $"Set validation recommended rule for [{propertyName}] to [{validationRuleRecommendedSql}]";
        }
    }
}
