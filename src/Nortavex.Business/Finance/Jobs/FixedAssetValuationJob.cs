/*
 * A scheduled job that recalculates the valuation of active fixed assets that have a depreciation
 * method, and saves only the assets whose stored amounts differ. OnExecute loads the stored
 * investment, depreciation and remaining amounts through LoadFixedAssetValues. It asks
 * IDepreciationService for fresh values for the same ids and writes the changed ones through
 * UpdateFixedAssetValuationService. Success and failure both reschedule the job with the default
 * interval, while a cancellation only marks it as interrupted.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.Business.Finance.FixedAssets;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.Jobs
{
    public class FixedAssetValuationJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Business.CustomerService");

        public override void OnExecute()
        {
            base.OnExecute();

            try
            {
                var values = LoadFixedAssetValues();

                var service = ContainerFactory.GetItem<IDepreciationService>();
                var calculatedValues = service.GetFixedAssetValues(
                    values.Select(x => x.FixedAssetId).ToList());
                
                // An asset is selected when the service returned no value for it or when any of
                // its three amounts differs. Example: stored 1000/200/800 against calculated
                // 1000/250/750 is selected, while an exact match is skipped.
                var idsToUpdate = values.Where(currentValue =>
                {
                    if (!calculatedValues.TryGetValue(
                            currentValue.FixedAssetId, out var val))
                    {
                        return true;
                    }

                    return
                        val.TotalInvestmentAmount != currentValue.InvestmentAmount ||
                        val.TotalDepreciationAmount != currentValue.DepreciationAmount ||
                        val.RemainingValue != currentValue.RemainingValue;
                }).Select(currentValue => currentValue.FixedAssetId).ToList();

                var updateService = new UpdateFixedAssetValuationService(Portal);

                foreach (var id in idsToUpdate)
                {
                    // Assets the service returned no valuation for are saved with a newly
                    // constructed FixedAssetValuation instead of being skipped.
                    if (!calculatedValues.TryGetValue(id, out var value))
                    {
                        value = new FixedAssetValuation();
                    }

                    updateService.SaveFixedAssetValuation(id, value);
                }

                UpdateJob(
                    $"Updated valuation of {idsToUpdate.Count()} maintenance objects",
                    -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
            catch (BW2CancelledException)
            {
                Status = ResultCode.Interrupted;
            }
            catch (System.Exception e)
            {
                // Logs the failure, then records the message and stack trace in the job results.
                // Errors raised while reporting are swallowed so that the reschedule below still
                // happens.
                ts.Error1(e, "Failed to execute FixedAssetValuationJob");
                try
                {
                    Results["Exception"] = e.ToString();
                    Results["Exception.StackTrace"] = e.StackTrace;
                    UpdateJob(e.Message, -1, -1, -1, -1,
                        JobNotificationIcon.ID.Error);
                }
                catch
                {
                    // eat it
                }

                RescheduleFromNow = GetDefaultRescheduleFromNow();
            }
        }

        private IReadOnlyList<(long FixedAssetId, decimal InvestmentAmount, decimal DepreciationAmount, decimal RemainingValue)> LoadFixedAssetValues()
        {
            // Loads only active objects that have a depreciation method dimension. The CC amounts
            // are the stored values that are compared with the service's results.
            var query = "SELECT MaintenanceObject_ID, MaintenanceObject_InvestmentAmountCC, MaintenanceObject_DepreciationAmountCC, MaintenanceObject_RemainingValueAmountCC\r\nFROM terpMaintenanceObjects\r\nWHERE MaintenanceObject_Active = 1\r\nAND MaintenanceObject_DepreciationMethod_Dimension_ID IS NOT NULL";

            return Portal.GetTable(query).GetTableRows()
                .Select(r =>
                (
                    FixedAssetId: r.AsInt64("MaintenanceObject_ID"),
                    InvestmentAmount: r.AsDecimal("MaintenanceObject_InvestmentAmountCC"),
                    DepreciationAmount: r.AsDecimal("MaintenanceObject_DepreciationAmountCC"),
                    RemainingValue: r.AsDecimal("MaintenanceObject_RemainingValueAmountCC")
                ))
                .ToList();
        }
    }
}
