/*
 * Toggles the requires-value flag of one business-object property and verifies it on an opened
 * item instead of relying on the metadata alone. CanApply only checks that the property lookup
 * succeeds, while IsApplied opens an item, clears the property's value and reads back both the
 * flag and the missing-data state.
 */
using System;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyRequiresValueStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly bool requiresValue;

        public ChangePropertyRequiresValueStep(long businessObjectId, string propertyName, bool requiresValue)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.requiresValue = requiresValue;
        }

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            tp.RequiresValue = requiresValue;
            businessObject.UpdateProperty(tp);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            try
            {
                // Any exception from the lookup, whatever its type, makes the step inapplicable.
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
            // Starts as null so that, if CreateItem throws, the finally block still runs and
            // passes null.
            BusinessItem copiedItem = null;
            try
            {
                copiedItem = businessObject.Portal.CreateItem(businessObject.GUID, true);
                // Clearing the value creates the empty state that the flag governs, so
                // IsDataMissing can be read against it.
                copiedItem.Properties[propertyName].Value = null;
                // Both parts must match. With requiresValue true, the flag is set and the empty
                // value is reported as missing; with false, neither holds.
                return copiedItem.Properties[propertyName].RequiresValue == requiresValue
                       && copiedItem.Properties[propertyName].IsDataMissing == requiresValue;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(copiedItem);
            }
        }

        public override string ToString()
        {
            return !requiresValue
                ? "Remove [Requires value] flag for [" + propertyName + "]"
                : "Set [Requires value] flag for [" + propertyName + "]";
        }

        #endregion
    }
}
