/*
 * Sets or clears the minimum value of a numeric business-object property and confirms it first
 * against the metadata and then, optionally, by probing an opened item. The probe assigns a value
 * just above the minimum, which must be accepted, and one just below it, which must raise
 * BW2InvalidDataException. A finally block closes the probed item.
 */
using System;
using System.Globalization;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyMinValueStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string minValue;
        /// <summary>
        /// When false, the metadata comparison alone decides IsApplied and no item is opened.
        /// </summary>
        private readonly bool shouldCreateItemToCheckIfApplied;

        /// <summary>
        /// Defaults to running the item probe.
        /// </summary>
        public ChangePropertyMinValueStep(long businessObjectId, string propertyName, string minValue)
            : this(businessObjectId, propertyName, minValue, true)
        {
        }

        public ChangePropertyMinValueStep(long businessObjectId, string propertyName, string minValue, bool shouldCreateItemToCheckIfApplied)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.minValue = minValue;
            this.shouldCreateItemToCheckIfApplied = shouldCreateItemToCheckIfApplied;
        }

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            // An empty minValue is written as given, which is how the step clears the limit.
            tp.MinValue = minValue;
            businessObject.UpdateProperty(tp);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // A minimum only applies to decimal and integer properties; any other data type makes
            // the step inapplicable.
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            return tp.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                || tp.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tInteger;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // This comparison ignores case, and null and empty count as different, unlike the
            // IsNullOrEmpty checks on the item below.
            if (!string.Equals(businessObject.GetPropertyByName(propertyName).MinValue, minValue, StringComparison.InvariantCultureIgnoreCase))
            {
                return false;
            }
            if (!shouldCreateItemToCheckIfApplied)
            {
                return true;
            }
            // we need create a copy of the item so we can change the minvalue freely and open and close many times if needed
            BusinessItem item = businessObject.Portal.CreateItem(businessObject.GUID, true);
            try
            {
                // No minimum is wanted and none is set on the item, so there is nothing left to
                // probe.
                if (string.IsNullOrEmpty(item.Properties[propertyName].MinValue) && string.IsNullOrEmpty(minValue))
                {
                    return true;
                }
                // The item has a minimum where none is wanted, or lacks one where one is wanted.
                if (string.IsNullOrEmpty(item.Properties[propertyName].MinValue) != string.IsNullOrEmpty(minValue))
                {
                    return false;
                }
                // The item's copy of the minimum must match as well as the metadata.
                if (!item.Properties[propertyName].MinValue.Equals(minValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    return false;
                }

                decimal i = 0;
                decimal? j = null;
                if (!string.IsNullOrEmpty(minValue))
                {
                    // Example: minValue "10.5" gives i = 11.5 and j = 9.5. A non-numeric minValue
                    // throws FormatException from Convert.ToDecimal, which is not caught here.
                    i = Convert.ToDecimal(minValue, CultureInfo.InvariantCulture) + 1;
                    j = Convert.ToDecimal(minValue, CultureInfo.InvariantCulture) - 1;
                }
                try
                {
                    // The value just above the minimum must be accepted, or validation is
                    // rejecting valid input.
                    item.Properties[propertyName].Value = i;
                }
                catch (BW2InvalidDataException)
                {
                    return false;
                }
                if (j != null)
                {
                    try
                    {
                        // Accepting the value below the minimum means the limit is not enforced,
                        // so the step is not applied.
                        item.Properties[propertyName].Value = j.Value;
                        return false;
                    }
                    catch (BW2InvalidDataException)
                    {
                        // if we have an exception this mean that the validation control has working.
                    }
                }

                // Reached once both probes behave as a working minimum would.
                return true;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        public override string ToString()
        {
            // An empty target reads as a removal, matching how Apply clears the limit.
            return string.IsNullOrEmpty(minValue)
                ? "Remove minimal value for [" + propertyName + "]"
                : "Change minimal value for [" + propertyName + "] to [" + minValue + "]";
        }

        #endregion
    }
}
