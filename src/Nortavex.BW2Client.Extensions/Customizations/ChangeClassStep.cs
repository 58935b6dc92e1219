/*
 * Switches the class recorded in a business object definition's BrowserClass property from one
 * .NET type to another. CanApply requires the stored name to match originalType. Apply writes
 * customType's full name in lower case, and IsApplied still accepts it because every comparison
 * ignores case. An empty value is read as BusinessItem's full name. When item creation checking is
 * on, IsApplied also creates an item for the definition and requires its runtime type to be
 * exactly customType.
 */
using System;
using System.Globalization;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public class ChangeClassStep : IBusinessObjectCustomizationStep
    {
        private readonly Type originalType;
        private readonly Type customType;
        /// <summary>
        /// When false, IsApplied relies on the stored class name alone and never creates a test
        /// item.
        /// </summary>
        private readonly bool shouldCreateItemToCheckIfApplied;

        /// <summary>
        /// Verification by creating an item is on unless the four-argument constructor turns it
        /// off.
        /// </summary>
        public ChangeClassStep(long businessObjectId, Type originalType, Type customType) : this(businessObjectId,
            originalType, customType, true)
        {
        }

        public ChangeClassStep(long businessObjectId, Type originalType, Type customType,
            bool shouldCreateItemToCheckIfApplied)
        {
            Id = businessObjectId;
            this.originalType = originalType;
            this.customType = customType;
            this.shouldCreateItemToCheckIfApplied = shouldCreateItemToCheckIfApplied;
        }

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            businessObject.Properties["BrowserClass"].Value =
                customType.FullName.ToLower(CultureInfo.InvariantCulture);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            return string.Equals(
                ReplaceEmptyValueWithBusinessItem(businessObject.Properties["BrowserClass"].ValueAsString),
                originalType.FullName, StringComparison.InvariantCultureIgnoreCase);
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            if (!string.Equals(
                ReplaceEmptyValueWithBusinessItem(businessObject
                    .Properties["BrowserClass"].ValueAsString), customType.FullName,
                StringComparison.InvariantCultureIgnoreCase))
            {
                return false;
            }

            if (!shouldCreateItemToCheckIfApplied)
            {
                return true;
            }

            // check it behaves as expected, e.g. temporarily disabled browser setting can lead to incorrectly created business item
            BusinessItem item = null;
            try
            {
                item = businessObject.Portal.CreateItem(businessObject.GUID, true);
                // Exact type equality, so an item whose type is a subclass of customType does not
                // count as applied.
                return item.GetType() == customType;
            }
            catch (Exception ex)
            {
                // A failure to create the item is logged and reported as not applied instead of
                // being thrown.
                businessObject.Portal.Trace.Log(ex,
                    $"Failed to change class to [{customType}] because item can not be created: {ex.Message}");
                return false;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        public override string ToString()
        {
            return $"Change class to [{customType}]";
        }

        private string ReplaceEmptyValueWithBusinessItem(string className)
        {
            // Example: a null or empty BrowserClass becomes BusinessItem's full name, so a step
            // whose originalType is BusinessItem can apply to a definition with no class set.
            return string.IsNullOrEmpty(className) ? typeof(BusinessItem).FullName : className;
        }
    }
}
