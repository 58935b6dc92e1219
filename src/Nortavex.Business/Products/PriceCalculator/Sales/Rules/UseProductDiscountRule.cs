/*
 * A sales price rule that sets the discount from product discounts in the rule's price group. When
 * several match, the highest percentage wins, and the translation helper provides its text. If no
 * product discount matches, the next rule in the chain is run. In the calculator's list, that next
 * rule is the product group rule.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseProductDiscountRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;
        private readonly PriceGroupNumber priceGroupNumber;
        private readonly long discountGroupId;

        public UseProductDiscountRule(IDiscountTranslationHelper discountTranslationHelper,
            PriceGroupNumber priceGroupNumber, long discountGroupId)
        {
            this.discountTranslationHelper = discountTranslationHelper;
            this.priceGroupNumber = priceGroupNumber;
            this.discountGroupId = discountGroupId;
        }

        public override void Execute(PriceAndDiscount result, SalesPriceCalculatorSource source,
            SalesPriceCalculatorParameters parameters)
        {
            if (result.Price == 0)
                ExecuteNext(result, source, parameters);

            var discounts = source.Discounts
                .Where(x =>
                    x.DiscountType == SalesDiscountType.Product &&
                    x.GroupNumber == priceGroupNumber);

            if (discounts.Any())
            {
                // Because the comparison is strict, ties keep the first matching entry. For
                // example, 3, 8, 8 selects the first 8.
                var selectedDiscounts =
                    discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                // Only the discount fields are written here. The price and currency set by earlier
                // rules are left as they are.
                result.DiscountPercent = selectedDiscounts.DiscountPercent;
                result.DiscountText = discountTranslationHelper.Translate(selectedDiscounts);
            }
            else
                ExecuteNext(result, source, parameters);
        }
    }
}
