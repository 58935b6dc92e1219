/*
 * A sales price rule that sets the discount from product-group discounts in the rule's price
 * group, filtering on discount type and group number. When several match, it takes the highest
 * percentage and stores the translated text of that discount. It is the last rule in the
 * calculator's list, so it runs only after every earlier discount rule has found no match.
 */
using System.Linq;

namespace Nortavex.Business.Products.PriceCalculator.Sales.Rules
{
    public class UseProductGroupDiscountRule : Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>
    {
        private readonly IDiscountTranslationHelper discountTranslationHelper;
        private readonly PriceGroupNumber priceGroupNumber;
        private readonly long discountGroupId;

        public UseProductGroupDiscountRule(IDiscountTranslationHelper discountTranslationHelper,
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
                    x.DiscountType == SalesDiscountType.ProductGroup &&
                    x.GroupNumber == priceGroupNumber);
            if (discounts.Any())
            {
                // Because the comparison is strict, ties keep the first entry. For example, 2, 9,
                // 9 selects the first 9.
                var selectedDiscounts =
                    discounts.Aggregate((curMax, x) => curMax == null || x.DiscountPercent > curMax.DiscountPercent ? x : curMax);
                // Only the discount percentage and text are written here. The price and currency
                // from earlier rules stay unchanged.
                result.DiscountPercent = selectedDiscounts.DiscountPercent;
                result.DiscountText = discountTranslationHelper.Translate(selectedDiscounts);
            }
            else
            {
                ExecuteNext(result, source, parameters);
            }
        }
    }
}
