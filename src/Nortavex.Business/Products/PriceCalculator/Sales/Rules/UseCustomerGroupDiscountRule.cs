/*
 * A sales price rule that sets the discount from customer-group discounts. A discount matches only
 * if it has this rule's price group and customer discount group. When several match, the highest
 * percentage wins and its translated text is stored. With no match, the result passes unchanged to
 * the next rule, so a match here stops the chain.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseCustomerGroupDiscountRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;
        private readonly PriceGroupNumber priceGroupNumber;
        private readonly long discountGroupId;

        public UseCustomerGroupDiscountRule(IDiscountTranslationHelper discountTranslationHelper,
            PriceGroupNumber priceGroupNumber, long discountGroupId)
        {
            this.discountTranslationHelper = discountTranslationHelper;
            this.priceGroupNumber = priceGroupNumber;
            this.discountGroupId = discountGroupId;
        }

        public override void Execute(PriceAndDiscount result, SalesPriceCalculatorSource source,
            SalesPriceCalculatorParameters parameters)
        {
            var discounts = source.Discounts
                .Where(x =>
                    x.DiscountType == SalesDiscountType.CustomerGroup &&
                    x.GroupNumber == priceGroupNumber &&
                    x.CustomerDiscountGroupId == discountGroupId);

            if (discounts.Any())
            {
                // Aggregate keeps the running maximum. Because the comparison is strict, equal
                // percentages keep the earlier entry, so 5, 10, 10 selects the first 10.
                var selectedDiscounts =
                    discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                result.DiscountPercent = selectedDiscounts.DiscountPercent;
                result.DiscountText = discountTranslationHelper.Translate(selectedDiscounts);
            }
            else
            {
                // With no matching discount, the next rule in the chain decides.
                ExecuteNext(result, source, parameters);
            }
        }
    }
}
