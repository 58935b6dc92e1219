/*
 * Sets the result price to the lowest nonzero Account-type price in the requested currency,
 * recalculated for the tax codes. When such a price exists the chain ends here, so no later rule,
 * including the discount rules, runs. Otherwise control passes to the next rule.
 */
using System.Linq;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.Products.PriceCalculator.Purchase.Rules
{
    public class UseSupplierPriceRule : Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>
    {
        private readonly ITaxCalculator taxCalculator;

        public UseSupplierPriceRule(ITaxCalculator taxCalculator)
        {
            this.taxCalculator = taxCalculator;
        }

        public override void Execute(PriceAndDiscount result, PurchasePriceCalculatorSource source, PurchasePriceCalculatorParameters parameters)
        {
            var prices = source.Prices.Where(x => x.PriceType == PriceType.Account
                                                  && x.CurrencyId == parameters.CurrencyId
                                                  && x.Price != decimal.Zero)
                .Select(x => x.Price);

            if (prices.Any())
            {
                var priceMin = prices.Min();
                // The tax recalculation is given the requested tax code and the product's own tax
                // code, and runs after the minimum is chosen, so only one value is converted.
                priceMin = taxCalculator.RecalculateTax(priceMin, parameters.TaxCodeId, source.ProductTaxCodeId);
                result.CurrencyId = parameters.CurrencyId;
                result.Price = priceMin;
                // Returning skips every later rule, so a supplier price is never combined with a
                // discount by this chain.
                return;
            }

            ExecuteNext(result, source, parameters);
        }
    }
}
