/*
 * Applies the largest discount of type ProductGroup to the price result. A found discount sets the
 * percent and the translated text and ends the chain. With no product-group discounts, control
 * passes to the next rule.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Purchase.Rules
{
    public class UseProductGroupDiscountRule : Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;

        public UseProductGroupDiscountRule(IDiscountTranslationHelper discountTranslationHelper)
        {
            this.discountTranslationHelper = discountTranslationHelper;
        }

        public override void Execute(PriceAndDiscount result, PurchasePriceCalculatorSource source, PurchasePriceCalculatorParameters parameters)
        {
            var discounts = source.Discounts.Where(x => x.DiscountType == PurchaseDiscountType.ProductGroup);
            if (discounts.Any())
            {
                // The entry with the highest DiscountPercent wins, and on a tie the earlier one is
                // kept. For percents 3, 7, 7 the first 7 is chosen.
                var discount = discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                result.DiscountPercent = discount.DiscountPercent;
                result.DiscountText = discountTranslationHelper.Translate(discount);

                // The chain ends here, and the already computed price stays in the result.
                return;
            }

            ExecuteNext(result, source, parameters);
        }
    }
}
