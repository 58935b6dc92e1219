/*
 * Purchase-side forms of the shared calculator types: discounts add a purchase discount type, the
 * source adds their list, and parameters add nothing.
 */
using System.Collections.Generic;
using Nortavex.Business.Products.PriceCalculator;


namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
	public class PurchaseDiscountData : DiscountData
	{
		public PurchaseDiscountType DiscountType { get; set; }
	}

	public class PurchasePriceCalculatorSource : PriceCalculatorSourceBase
	{
		public IEnumerable<PurchaseDiscountData> Discounts { get; set; }
    }

	public class PurchasePriceCalculatorParameters : PriceCalculatorParametersBase
	{

	}
}
