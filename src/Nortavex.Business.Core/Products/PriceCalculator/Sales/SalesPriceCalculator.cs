/*
 * Sales-side forms of the shared calculator types. Discounts add a sales discount type, the source
 * adds its discount list plus price group and discount group data, and the parameters add price
 * group and discount group ids.
 */
using System.Collections.Generic;
using Nortavex.Business.Products.PriceCalculator;


namespace Nortavex.Business.Products.PriceCalculator.Sales
{
	public class SalesDiscountData : DiscountData
	{
		public SalesDiscountType DiscountType { get; set; }
	}

	public class SalesPriceCalculatorSource : PriceCalculatorSourceBase
	{
		public IEnumerable<SalesDiscountData> Discounts { get; set; }

		public PriceGroupNumber PriceGroupNumber { get; set; }

		/// <summary>
		/// Kept separately from PriceGroupNumber, so the source carries both group numbers at once.
		/// </summary>
		public PriceGroupNumber AccountPriceGroupNumber { get; set; }

		public long CustomerDiscountGroupId { get; set; }
	}

    public class SalesPriceCalculatorParameters : PriceCalculatorParametersBase
	{
        public long PriceGroupId { get; set; }

        public long DiscountGroupId { get; set; }
    }
}
