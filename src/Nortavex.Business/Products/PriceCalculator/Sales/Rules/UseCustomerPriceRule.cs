/*
 * A sales price rule that sets the price from customer (Account) prices in the requested currency,
 * skipping zero prices. The lowest price is passed through RecalculateTax with the parameters' and
 * the product's tax codes. When such a price exists, no later rule runs, so no discount rule
 * applies after it.
 */
using System.Linq;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseCustomerPriceRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly ITaxCalculator taxCalculator;

        public UseCustomerPriceRule(ITaxCalculator taxCalculator)
        {
            this.taxCalculator = taxCalculator;
        }

        public override void Execute(PriceAndDiscount result, SalesPriceCalculatorSource source, SalesPriceCalculatorParameters parameters)
        {
            var prices = source.Prices
                .Where(x => x.PriceType == PriceType.Account && x.CurrencyId == parameters.CurrencyId && x.Price != 0)
                .Select(x => x.Price);

            if (prices.Any())
            {
                // Prices of 12.5, 0 and 10 in the currency give 10, because the 0 was filtered out
                // above.
                var minPrice = prices.Min();
                minPrice = taxCalculator.RecalculateTax(minPrice, parameters.TaxCodeId, source.ProductTaxCodeId);
                result.CurrencyId = parameters.CurrencyId;
                result.Price = minPrice;
            }
            else
            {
                // With no customer price, the next rule decides.
                ExecuteNext(result, source, parameters);
            }
        }
    }
}
