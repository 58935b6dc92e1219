/*
 * Re-values a fixed asset when an item event arrives for one of two things: a released financial
 * document linked to a maintenance object, or a maintenance object whose event data carries an
 * investment amount. IsItemEventApplicable filters the events and ProcessEvent handles them, and
 * both use GetFixedAssetId to resolve the same asset id. The valuation comes from the depreciation
 * service and is saved through UpdateFixedAssetValuationService.
 */
using System.Collections.Generic;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;
using static Nortavex.Business.Constants;
using Nortavex.Business.Service;

namespace Nortavex.Business.Finance.FixedAssets
{
    public class FixedAssetTransactionEventListenerService : EventListenerServiceBase
    {
        static readonly TraceSource ts = new TraceSource("Business.CustomerService");

        public FixedAssetTransactionEventListenerService(Application app) : base(app) { }

        protected override bool IsItemEventApplicable(ItemEventArgs e, ServerEventEnum type)
        {
            return IsApplicableFinancialDocument(e) || IsApplicableMaintenanceObject(e);
        }

        bool IsApplicableFinancialDocument(ItemEventArgs e)
        {
            if (e.ItemId.Boid != Nortavex.Business.Constants.Finance.Objects.SingleDocument.Id)
                return false;

            // A document with no linked maintenance object yields 0 here and is ignored.
            if (GetFixedAssetId(e) == 0)
                return false;

            long statusDimensionId = 0;
            // Only released documents qualify, and an event without the status field counts as not
            // released.
            if (!e.TryGetValueAsInt64("FinancialDocument_Status_Dimension_ID", ref statusDimensionId) || statusDimensionId != Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id)
                return false;

            return true;
        }

        bool IsApplicableMaintenanceObject(ItemEventArgs e)
        {
            if (e.ItemId.Boid != Constants.CustomerServices.Objects.MaintenanceObject.Id)
                return false;

            // A maintenance object event triggers re-valuation only when its data includes the
            // investment amount field.
            return e.ContainsKey("MaintenanceObject_Input_InvestmentAmountCC");
        }

        protected override void ProcessEvent(ItemEventArgs e, ServerEventEnum type)
        {
            long fixedAssetId = GetFixedAssetId(e);

            DoFixedAssetValuation(fixedAssetId);
        }

        /// <summary>
        /// Prefers the document's maintenance object field. For a maintenance object event it falls
        /// back to the item's own id, and otherwise returns 0.
        /// </summary>
        long GetFixedAssetId(ItemEventArgs e)
        {
            long fixedAssetId = 0;
            if (e.TryGetValueAsInt64("FinancialDocument_MaintenanceObject_ID", ref fixedAssetId))
                return fixedAssetId;

            if (e.ItemId.Boid == Constants.CustomerServices.Objects.MaintenanceObject.Id)
                return e.ItemId.Id;

            return fixedAssetId;
        }

        void DoFixedAssetValuation(long fixedAssetId)
        {
            var sl = ContainerFactory.GetItem<IDepreciationService>();

            IDictionary<long, FixedAssetValuation> valuations = sl.GetFixedAssetValues(new[] { fixedAssetId });

            FixedAssetValuation valuation;

            // An asset missing from the service result still gets a default valuation, so a save
            // is made either way.
            if (!valuations.TryGetValue(fixedAssetId, out valuation))
                valuation = new FixedAssetValuation();

            var sv = new UpdateFixedAssetValuationService(app.Portal);


            sv.SaveFixedAssetValuation(fixedAssetId, valuation);
        }
    }
}
