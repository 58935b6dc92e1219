/*
 * Tests PriceInfo's sorting of prices. Among undated prices with quantity 0, the lowest becomes
 * the base price: 9.90 beats 12.50 and 11.00. Positive quantities become scale prices ordered by
 * quantity, so 10 and 50 give 9.00 and 8.00. A dated price becomes the single special offer. The
 * second test checks that a negative quantity throws ArgumentException, that a dated scale price
 * or a second offer throws LocalizableException, and that refused prices leave ScalePrices empty.
 */
using System;
using System.Linq;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>How a product variant's prices are sorted into base, scale and special offer prices.</summary>
	public class PriceInfoTests
	{
		[Fact]
		public void Prices_become_lowest_base_price_sorted_scale_prices_and_one_offer()
		{
			var info = new PriceInfo(5);
			info.AddPrice(12.50m, 0, default(DateTime), default(DateTime));
			info.AddPrice(9.90m, 0, default(DateTime), default(DateTime));
			info.AddPrice(11.00m, 0, default(DateTime), default(DateTime));
			info.AddPrice(8.00m, 50, default(DateTime), default(DateTime));
			info.AddPrice(9.00m, 10, default(DateTime), default(DateTime));
			info.AddPrice(7.50m, 0, new DateTime(2024, 1, 1), new DateTime(2024, 1, 31));

			Assert.Equal(9.90m, info.Price);
			Assert.Equal(new[] { 10m, 50m }, info.ScalePrices.Select(p => p.Quantity).ToArray());
			Assert.Equal(new[] { 9.00m, 8.00m }, info.ScalePrices.Select(p => p.Price).ToArray());
			Assert.Equal(7.50m, info.SpecialOffierPrice.Single().Price);
		}

		[Fact]
		public void Negative_quantities_dated_scale_prices_and_a_second_offer_are_refused()
		{
			var info = new PriceInfo(5);
			info.AddPrice(7.50m, 0, new DateTime(2024, 1, 1), default(DateTime));

			Assert.Throws<ArgumentException>(() => info.AddPrice(1m, -1, default(DateTime), default(DateTime)));
			Assert.Throws<LocalizableException>(() => info.AddPrice(1m, 10, new DateTime(2024, 1, 1), default(DateTime)));
			// A price with only an end date counts as an offer, so it is the second offer after
			// the one added earlier.
			Assert.Throws<LocalizableException>(() => info.AddPrice(6m, 0, default(DateTime), new DateTime(2024, 2, 1)));
			Assert.Empty(info.ScalePrices);
		}
	}
}
