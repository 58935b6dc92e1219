/*
 * Sets the result price to the lowest nonzero Special-type price in the requested currency, after
 * tax recalculation. Unlike the supplier price rule, it always continues the chain, so the
 * discount rules after it can still add a discount.
 */
using System.Linq;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.Products.PriceCalculator.Purchase.Rules
{
    public class UseScalePriceRule : Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>
    {
        private readonly ITaxCalculator taxCalculator;

        public UseScalePriceRule(ITaxCalculator taxCalculator)
        {
            this.taxCalculator = taxCalculator;
        }

        public override void Execute(PriceAndDiscount result, PurchasePriceCalculatorSource source, PurchasePriceCalculatorParameters parameters)
        {
            // Prices of zero are left out, so they can never win the Min() below. Prices in other
            // currencies are also ignored.
            var prices = source.Prices.Where(x => x.PriceType == PriceType.Special
                                                  && x.CurrencyId == parameters.CurrencyId
                                                  && x.Price != decimal.Zero)
                .Select(x => x.Price);

            if (prices.Any())
            {
                result.CurrencyId = parameters.CurrencyId;

                var priceMin = prices.Min();
                priceMin = taxCalculator.RecalculateTax(priceMin, parameters.TaxCodeId, source.ProductTaxCodeId);
                result.Price = priceMin;
            }

            // This call is reached whether or not a price was found; with no matching price the
            // result keeps whatever it already held.
            ExecuteNext(result, source, parameters);
        }
    }
}
