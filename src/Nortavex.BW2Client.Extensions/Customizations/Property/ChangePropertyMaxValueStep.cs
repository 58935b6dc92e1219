/*
 * Sets or clears the maximum value of a numeric business-object property and verifies it in two
 * stages. IsApplied first compares the stored metadata. When enabled, it then opens an item and
 * probes validation: a value just below the limit must be accepted, and a value just above it must
 * be rejected with BW2InvalidDataException. Once the item is opened, it is closed in a finally
 * block.
 */
using System;
using System.Globalization;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyMaxValueStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly string maxValue;
        /// <summary>
        /// When false, IsApplied relies on the metadata comparison alone and skips the item probe.
        /// </summary>
        private readonly bool shouldCreateItemToCheckIfApplied;

        /// <summary>
        /// Defaults to running the item probe.
        /// </summary>
        public ChangePropertyMaxValueStep(long businessObjectId, string propertyName, string maxValue)
            : this(businessObjectId, propertyName, maxValue, true)
        {
        }

        public ChangePropertyMaxValueStep(long businessObjectId, string propertyName, string maxValue, bool shouldCreateItemToCheckIfApplied)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.maxValue = maxValue;
            this.shouldCreateItemToCheckIfApplied = shouldCreateItemToCheckIfApplied;
        }

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            // Same fetch, edit and UpdateProperty pattern as the other property steps; an empty
            // maxValue is written as given to clear the limit.
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            tp.MaxValue = maxValue;
            businessObject.UpdateProperty(tp);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // Only decimal and integer properties accept a maximum; any other data type makes the
            // step inapplicable.
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            return tp.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                || tp.DataType == BusinessProperty.BusinessPropertyDataTypeEnum.tInteger;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // The raw strings are compared ignoring case, so null and empty differ here even
            // though the item checks below treat them alike.
            if (!string.Equals(businessObject.GetPropertyByName(propertyName).MaxValue, maxValue, StringComparison.InvariantCultureIgnoreCase))
            {
                return false;
            }
            if (!shouldCreateItemToCheckIfApplied)
            {
                return true;
            }
            BusinessItem item = businessObject.Portal.CreateItem(businessObject.GUID, true);
            // we need create a copy of the item so we can change tmaxvalue freely and open and close many times if needed
            try
            {
                // Both sides empty means no limit is expected and none is set, so there is nothing
                // to probe.
                if (string.IsNullOrEmpty(item.Properties[propertyName].MaxValue) && string.IsNullOrEmpty(maxValue))
                {
                    return true;
                }
                // Exactly one side empty means a limit is present where none is wanted, or missing
                // where one is wanted.
                if (string.IsNullOrEmpty(item.Properties[propertyName].MaxValue) != string.IsNullOrEmpty(maxValue))
                {
                    return false;
                }
                // The item's own value must also match, not just the business object's metadata.
                if (!item.Properties[propertyName].MaxValue.Equals(maxValue, StringComparison.InvariantCultureIgnoreCase))
                {
                    return false;
                }

                decimal i = 0;
                decimal? j = null;
                if (!string.IsNullOrEmpty(maxValue))
                {
                    // Example: maxValue "100" gives i = 99 and j = 101. A non-numeric maxValue
                    // makes Convert.ToDecimal throw FormatException, which is not caught here.
                    i = Convert.ToDecimal(maxValue, CultureInfo.InvariantCulture) - 1;
                    j = Convert.ToDecimal(maxValue, CultureInfo.InvariantCulture) + 1;
                }
                try
                {
                    // A value inside the limit must be accepted. Rejection means validation
                    // refuses valid input, so the step is not treated as applied.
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
                        // If the value past the limit is accepted, the maximum is not enforced.
                        item.Properties[propertyName].Value = j.Value;
                        return false;
                    }
                    catch (BW2InvalidDataException)
                    {
                        // if we have an exception this mean that the validation control has working.
                    }
                }

                // Reached once the probe has found no contradiction.
                return true;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        public override string ToString()
        {
            // An empty target is described as removing the limit, matching how Apply clears it.
            return string.IsNullOrEmpty(maxValue)
                ? "Remove maximal value for [" + propertyName + "]"
                : "Change maximal value for [" + propertyName + "] to [" + maxValue + "]";
        }

        #endregion
    }
}
