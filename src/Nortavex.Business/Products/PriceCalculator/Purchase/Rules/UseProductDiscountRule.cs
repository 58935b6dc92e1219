/*
 * Applies the largest discount of type Product to the price result. If at least one such discount
 * exists, this rule sets the percent and the translated text and ends the chain. Otherwise it
 * passes control on to the next rule unchanged.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Purchase.Rules
{
    public class UseProductDiscountRule : Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;

        public UseProductDiscountRule(IDiscountTranslationHelper discountTranslationHelper)
        {
            this.discountTranslationHelper = discountTranslationHelper;
        }

        public override void Execute(PriceAndDiscount result, PurchasePriceCalculatorSource source, PurchasePriceCalculatorParameters parameters)
        {
            var discounts = source.Discounts.Where(x => x.DiscountType == PurchaseDiscountType.Product);
            if (discounts.Any())
            {
                // The seedless Aggregate keeps the entry with the highest DiscountPercent, and on
                // a tie the earlier entry stays because the comparison is strict. For percents 5,
                // 10, 10 the first 10 wins.
                var discount = discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                result.DiscountPercent = discount.DiscountPercent;
                result.DiscountText = discountTranslationHelper.Translate(discount);

                // Returning here stops the chain, so later rules such as the product-group
                // discount do not run.
                return;
            }

            ExecuteNext(result, source, parameters);
        }
    }
}
