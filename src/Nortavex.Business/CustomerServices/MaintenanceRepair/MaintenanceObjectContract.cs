/*
 * Holds a contract entry of a maintenance object with a validity period. Valid-until is editable
 * only once valid-from is set, is cleared when valid-from is cleared, and may not lie before
 * valid-from. Before saving, both dates are cut to whole days, and the period is checked against
 * every other contract entry of the same maintenance object. Any overlap aborts the save with a
 * localizable exception. The object reference is locked when the parent is a maintenance object,
 * and the sales document reference is locked when the parent is a contract.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Sales.Contracts;
using Nortavex.Utils;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    public class MaintenanceObjectContract : BusinessSuiteBase
    {
        private const string ValidFromPropertyName = "MaintenanceObjectContract_ValidFrom";
        private const string ValidUntilPropertyName = "MaintenanceObjectContract_ValidUntil";
        /// <summary>
        /// Message template whose four placeholders are filled in ValidatePeriods.
        /// </summary>
        private const string MaintenanceObjectContractValidatePeriodsError = "Contract conditions with the validity period from [{start}] until [{end}] overlap with the conditions from [{otherStart}] to [{otherEnd}]. Only one conditions can be valid at any given time.";

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);
            // Period checks are skipped once the base logic has already cancelled.
            if (Cancel)
            {
                return;
            }
            ValidatePeriods();
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            switch (sender.Name)
            {
                case ValidFromPropertyName:
                    // Clearing valid-from also clears valid-until; SetReadOnly then locks
                    // valid-until again.
                    if (sender.ValueAsDateTime == DateTime.MinValue)
                    {
                        Properties[ValidUntilPropertyName].Value = null;
                    }
                    SetReadOnly();
                    break;
            }
        }

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            base.OnPropertyValidate(sender, ref NewValue, ref cancel);
            if (cancel)
            {
                return;
            }
            switch (sender.Name)
            {
                case ValidUntilPropertyName:
                    cancel = !EndValidate(NewValue);
                    break;
            }
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            Properties[ValidUntilPropertyName].ReadOnly = ReadOnly || Properties[ValidFromPropertyName].IsEmpty;
            // A reference supplied by the parent cannot be changed here.
            Properties["MaintenanceObjectContract_MaintenanceObject_ID"].ReadOnly = ReadOnly || (Parent != null && Parent is MaintenanceObject);
            Properties["MaintenanceObjectContract_SalesDocument_ID"].ReadOnly = ReadOnly || (Parent != null && Parent is ContractBase);
        }

        private bool EndValidate(object newValue)
        {
            // An empty end date is always accepted and means open-ended.
            if (newValue == null || DateTime.MinValue.Equals(newValue))
            {
                return true;
            }

            var validUntil = Convert.ToDateTime(newValue);
            var validFrom = Properties[ValidFromPropertyName].ValueAsDateTime;
            // Without a start, validFrom becomes MaxValue, so any concrete end is rejected. With a
            // start on the 10th, an end on the 5th also fails.
            if (validFrom == DateTime.MinValue)
            {
                validFrom = DateTime.MaxValue;
            }
            var result = validFrom <= validUntil;
            if (!result)
            {
                // On rejection a translated balloon is shown on the end-date control if one is
                // found.
                Control ctrl = Properties[ValidUntilPropertyName].FindControl();
                if (ctrl != null)
                {
                    string message = Portal.Translation.GetTranslationText("EndDateEarlierThanStartDate");
                    ctrl.BalloonBox(message, "", "msgbox2");
                }
            }
            return result;
        }

        private void ValidatePeriods()
        {
            var validFromProperty = Properties[ValidFromPropertyName];
            var validFrom = validFromProperty.ValueAsDateTime;
            // Times are cut to the date and written back, so stored periods cover whole days.
            if (validFrom.TimeOfDay != TimeSpan.Zero)
            {
                validFrom = validFrom.Date;
                validFromProperty.Value = validFrom;
            }

            var validUntilProperty = Properties[ValidUntilPropertyName];
            var validUntil = validUntilProperty.ValueAsDateTime;
            // An empty end is treated as open-ended for the comparison.
            if (validUntil == DateTime.MinValue)
            {
                validUntil = DateTime.MaxValue;
            }
            else if (validUntil.TimeOfDay != TimeSpan.Zero)
            {
                validUntil = validUntil.Date;
                validUntilProperty.Value = validUntil;
            }

            var otherPeriods = GetOtherConditionPeriods();
            if (otherPeriods.IsEmpty())
            {
                return;
            }

            foreach (var otherPeriod in otherPeriods)
            {
                // Both ends count as inclusive, so periods touching on one day overlap. A period
                // ending on the 10th conflicts with another starting on the 10th.
                if (otherPeriod.Item1 <= validUntil && validFrom <= otherPeriod.Item2)
                {
                    var exc = new LocalizableException(nameof(MaintenanceObjectContractValidatePeriodsError), MaintenanceObjectContractValidatePeriodsError);
                    exc.LocalizableMessage.SetString("start", validFrom.ToString("d"));
                    exc.LocalizableMessage.SetString("end", validUntil.ToString("d"));
                    exc.LocalizableMessage.SetString("otherStart", otherPeriod.Item1.ToString("d"));
                    exc.LocalizableMessage.SetString("otherEnd", otherPeriod.Item2.ToString("d"));
                    throw exc;
                }
            }
        }

        private IEnumerable<(DateTime, DateTime)> GetOtherConditionPeriods()
        {
            // Reads every other entry of the same maintenance object and leaves out this record by
            // its ID.
            var sql = $@"
SELECT
     [MaintenanceObjectContract_ValidFrom]
    ,[MaintenanceObjectContract_ValidUntil]
FROM [terpMaintenanceObjectsContracts]
WHERE
	[MaintenanceObjectContract_MaintenanceObject_ID] = {Properties["MaintenanceObjectContract_MaintenanceObject_ID"].ValueAsInt64} AND
	[MaintenanceObjectContract_ID] != {ID}";
            return Portal.GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(row =>
                {
                    var from = Convert.ToDateTime(row[ValidFromPropertyName]);
                    var until = Convert.ToDateTime(row[ValidUntilPropertyName]);
                    // A default end value becomes MaxValue, matching how an empty end of this
                    // entry is handled.
                    return (from, until == default ? DateTime.MaxValue : until);
                });
        }
    }
}
