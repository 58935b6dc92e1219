/*
 * A sales price rule that sets the price from special prices. A price counts only if it is in the
 * requested currency, belongs to the rule's price group and is not zero. The lowest such price
 * goes through RecalculateTax with the parameters' and the product's tax codes. The chain always
 * continues afterwards, so the discount rules can still add a discount to this price.
 */
using System.Linq;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseScalePriceRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly ITaxCalculator taxCalculator;
        private readonly PriceGroupNumber priceGroupNumber;

        public UseScalePriceRule(ITaxCalculator taxCalculator, PriceGroupNumber priceGroupNumber)
        {
            this.taxCalculator = taxCalculator;
            this.priceGroupNumber = priceGroupNumber;
        }

        public override void Execute(PriceAndDiscount result, SalesPriceCalculatorSource source, SalesPriceCalculatorParameters parameters)
        {
            var prices = source.Prices
                .Where(x => x.PriceType == PriceType.Special && x.CurrencyId == parameters.CurrencyId && x.Price != 0
                    && x.GroupNumber == priceGroupNumber)
                .Select(x => x.Price);

            if (prices.Any())
            {
                result.CurrencyId = parameters.CurrencyId;
                // Prices of 20, 0 and 15 give 15. Currency and price are set only when such a
                // price exists.
                var minPrice = prices.Min();
                minPrice = taxCalculator.RecalculateTax(minPrice, parameters.TaxCodeId, source.ProductTaxCodeId);
                result.Price = minPrice;
            }

            // This call is unconditional, so the discount rules run whether or not a special price
            // was found.
            ExecuteNext(result, source, parameters);
        }
    }
}
