/*
 * Changes the default value of one property in a business object definition. CanApply only
 * requires that the property can be found. IsApplied first compares the stored default exactly.
 * When item creation checking is on, it then creates a new item and compares the value that item
 * receives with the default after SQL replacement, writing booleans as 1 or 0.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyDefaultValueStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string defaultValue;
        /// <summary>
        /// When false, IsApplied stops after comparing the stored default text.
        /// </summary>
        private readonly bool shouldCreateItemToCheckIfApplied;

        public ChangePropertyDefaultValueStep(long businessObjectId, string propertyName, string defaultValue) : this(
            businessObjectId, propertyName, defaultValue, true)
        {
        }

        public ChangePropertyDefaultValueStep(long businessObjectId, string propertyName, string defaultValue,
            bool shouldCreateItemToCheckIfApplied)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.defaultValue = defaultValue;
            this.shouldCreateItemToCheckIfApplied = shouldCreateItemToCheckIfApplied;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            var prop = businessObject.GetPropertyByName(propertyName);
            prop.DefaultValue = defaultValue;
            businessObject.UpdateProperty(prop);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            try
            {
                // Any exception while looking up the property, such as for an unknown name, means
                // the step cannot apply.
                businessObject.GetPropertyByName(propertyName);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Case-sensitive comparison under the invariant culture, unlike the case-insensitive
            // comparison against the created item below.
            if (!string.Equals(businessObject.GetPropertyByName(propertyName).DefaultValue, defaultValue,
                StringComparison.InvariantCulture))
            {
                return false;
            }

            if (!shouldCreateItemToCheckIfApplied)
            {
                return true;
            }

            // With item creation checking on, a default starting with select followed by a space
            // is therefore never reported as applied, and the verification pass in
            // PortalCustomization records it as failed.
            if (defaultValue != null && defaultValue.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase))
            {
                // ignore checking SQL (does not work reliably)
                return false;
            }

            // check it behaves as expected, e. g. somebody may have modified business item's initializing code
            var item = businessObject.Portal.CreateItem(businessObject.GUID, false);
            // The created item is closed in finally, whatever the comparison returns.
            try
            {
                // A null default expects an empty property. Otherwise the item's value must be set
                // and, as text, equal the default after ReplaceSQL, ignoring case. Example:
                // default 1 on a boolean property matches an item whose value is true.
                return (defaultValue == null && item.Properties[propertyName].IsEmpty) ||
                       (item.Properties[propertyName].Value != null &&
                        GetValueAsString(item.Properties[propertyName]).Equals(
                            businessObject.ReplaceSQL(defaultValue, false, null, false),
                            StringComparison.InvariantCultureIgnoreCase));
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        private string GetValueAsString(BusinessProperty property)
        {
            // boolean case
            if (property.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            {
                return property.ValueAsBoolean ? "1" : "0";
            }

            return property.ValueAsString;
        }

        public override string ToString()
        {
            return $"Change default value for [{propertyName}] to [{defaultValue}]";
        }
    }
}
