/*
 * Sets or clears the auto-number configuration of one property in a business object definition.
 * The constructor requires that autoNumberType No goes with an empty key and every other type with
 * a non-empty key. CanApply limits the change to string properties, and IsApplied compares both
 * type and key on the stored property.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyAutoNumberStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly PropertyInfo.AutoNumberType autoNumberType;
        private readonly string autoNumberKey;

        public ChangePropertyAutoNumberStep(long businessObjectId, string propertyName,
            PropertyInfo.AutoNumberType autoNumberType, string autoNumberKey)
        {
            // Throws when disabling with a key or enabling without one. Example: (No, null) and (a
            // non-No type, INV) pass, while (No, INV) and (a non-No type, empty) throw.
            if ((autoNumberType == PropertyInfo.AutoNumberType.No) == !String.IsNullOrEmpty(autoNumberKey))
            {
                throw new ArgumentException(nameof(autoNumberKey));
            }

            Id = businessObjectId;
            this.propertyName = propertyName;
            this.autoNumberType = autoNumberType;
            this.autoNumberKey = autoNumberKey;
        }


        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            prop.AutoNumberType = autoNumberType;
            prop.AutoNumberKey = autoNumberKey;
            // Type and key are passed back together in a single UpdateProperty call.
            businessObject.UpdateProperty(prop);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            // Enabling needs a normal content type, while disabling is allowed for any content
            // type. The data type must be string in both cases.
            return (prop.ContentType == PropertyInfo.ContentType.ctNormal ||
                    autoNumberType == PropertyInfo.AutoNumberType.No) &&
                   prop.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tString;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            // Null and empty keys count as equal; otherwise keys are compared ignoring case.
            return prop.AutoNumberType == autoNumberType &&
                   ((String.IsNullOrEmpty(prop.AutoNumberKey) &&
                     String.IsNullOrEmpty(autoNumberKey)) || String.Equals(
                       prop.AutoNumberKey,
                       autoNumberKey,
                       StringComparison.InvariantCultureIgnoreCase));
        }

        public override string ToString()
        {
            if (autoNumberType == PropertyInfo.AutoNumberType.No)
            {
                return "Disable autonumber for [" + propertyName + "]";
            }

            return "Set [" + Enum.GetName(typeof(PropertyInfo.AutoNumberType), autoNumberType) + "] autonumber for [" +
                   propertyName + "] to [" + autoNumberKey + "]";
        }
    }
}
