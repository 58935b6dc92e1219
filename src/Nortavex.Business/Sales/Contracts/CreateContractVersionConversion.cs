/*
 * Converts a contract version into an existing contract version, with both the source and the
 * target object set to the contract version type and both factors passed as one. When price
 * recalculation is not requested, both all prices and explicit prices are preserved. When tax-code
 * updating is requested, each new product line gets its tax code reset after the base has created
 * it.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.Sales.Documents.Items;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using static Nortavex.Business.Constants;
using DocumentBase = OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase;

namespace Nortavex.Business.Sales.Contracts
{
    public class CreateContractVersionConversion : SalesDocumentToExistingDocumentConversionBase
    {
        private readonly bool recalculatePrices;
        private readonly bool updateTaxcodes;
        
        /// <summary>
        /// With recalculation off, both flags are true and prices are kept; with it on, both are
        /// false and prices are found again.
        /// </summary>
        protected override bool PreserveAllPrices => !recalculatePrices;

        protected override bool PreserveExplicitPrices => !recalculatePrices;

        public CreateContractVersionConversion(
            Portal portal,
            ContractVersion targetDocument,
            bool recalculatePrices,
            bool updateTaxcodes)
            : base(
                portal.Application,
                portal,
                Constants.Sales.Objects.ContractVersion.Guid,
                Constants.Sales.Objects.ContractVersion.Guid,
                targetDocument,
                decimal.One,
                decimal.One)
        {
            this.recalculatePrices = recalculatePrices;
            this.updateTaxcodes = updateTaxcodes;
        }

        /// <summary>
        /// The base handling runs first so the line is fully built before its tax code is set.
        /// </summary>
        protected override void OnItemCreated(DocumentBase targetDocument, DocumentBase sourceDocument, BusinessItem sourceLine, BusinessItem targetLine)
        {
            base.OnItemCreated(targetDocument, sourceDocument, sourceLine, targetLine);

            if (updateTaxcodes && targetLine is Product productLine)
            {
                // Only product lines are touched; other line types keep the values they got from
                // the conversion.
                productLine.SetProductTaxcode(true);
            }
        }
    }
}
