/*
 * Writes the totals of a valuation (investment, depreciation and remaining value) back to the
 * asset row and posts an update server event for the asset. SaveFixedAssetValuation runs both in
 * its own transactional script and executes it. SaveFixedAssetValuationToDBScript only adds them
 * to a script the caller supplies, so they commit together with the caller's other statements.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.CustomerServices.Objects;

namespace Nortavex.Business.Finance.FixedAssets
{
    /// <summary>
    /// Service for updating fixed asset valuation
    /// </summary>
    public class UpdateFixedAssetValuationService
    {
        private readonly Portal portal;

        /// <constructor />
        public UpdateFixedAssetValuationService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Saves fixed asset valuation in database
        /// </summary>
        public void SaveFixedAssetValuation(long fixedAssetId, FixedAssetValuation fixedAssetValuation)
        {
            // The script is disposed by using even if Execute throws.
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                SaveFixedAssetValuationToDBScript(dbs, fixedAssetId, fixedAssetValuation);
                dbs.Execute();
            }
        }

        /// <summary>
        /// Saves fixed asset valuation in DB script
        /// </summary>
        public void SaveFixedAssetValuationToDBScript(DBScript dbs, long fixedAssetId, FixedAssetValuation fixedAssetValuation)
        {
            // The arguments bind in order to @1 through @4. The caller must execute the script
            // itself, because nothing is written here.
            dbs.AddSQL(
                @"UPDATE terpMaintenanceObjects
SET MaintenanceObject_InvestmentAmountCC = @1
, MaintenanceObject_DepreciationAmountCC = @2
, MaintenanceObject_RemainingValueAmountCC = @3
WHERE MaintenanceObject_ID = @4",
                fixedAssetValuation.TotalInvestmentAmount,
                fixedAssetValuation.TotalDepreciationAmount,
                fixedAssetValuation.RemainingValue,
                fixedAssetId);
            // The event is added to the same script as the UPDATE, with the asset id and the
            // maintenance object business object id.
            portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, fixedAssetId, MaintenanceObject.Id, 0x7fffffffffffffffL, 0x7fffffffffffffffL, "", "");
        }
    }
}
