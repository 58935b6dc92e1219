/*
 * A sales price rule that sets the discount from discounts defined for a product group and
 * customer group together. A discount matches only if it has this rule's price group and customer
 * discount group. The highest matching percentage wins, and its translated text is stored. The
 * calculator puts this rule before the plain customer-group rule, so a match here ends the chain
 * before that rule is tried.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseProductGroupCustomerGroupDiscountRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;
        private readonly PriceGroupNumber priceGroupNumber;
        private readonly long discountGroupId;

        public UseProductGroupCustomerGroupDiscountRule(IDiscountTranslationHelper discountTranslationHelper,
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
                    x.DiscountType == SalesDiscountType.ProductGroupCustomerGroup &&
                    x.GroupNumber == priceGroupNumber &&
                    x.CustomerDiscountGroupId == discountGroupId);

            if (discounts.Any())
            {
                // Because the comparison is strict, equal percentages keep the earlier entry. For
                // example, 4, 6, 6 selects the first 6.
                var selectedDiscounts =
                    discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                result.DiscountPercent = selectedDiscounts.DiscountPercent;
                // The text comes from the translation helper that the calculator built with the
                // chosen language numbers.
                result.DiscountText = discountTranslationHelper.Translate(selectedDiscounts);
            }
            else
            {
                // With no match, the customer-group discount rule is tried next in the
                // calculator's order.
                ExecuteNext(result, source, parameters);
            }
        }
    }
}
