/*
 * Prices a service by running the sales price calculator for one unit with the same product,
 * account, date and currency rates, then copies its price and currency into the result. It never
 * calls the next rule, so it ends any chain it is placed in.
 */
using System;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
	/// <summary>
	/// Uses the sales price calculator to resolve the price and its currency.
	/// </summary>
	public class UseSalesPriceRule : Rule
	{
		public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
		{
			// The calculator is resolved from the container on each call.
			var calculator = ContainerFactory.GetItem<PriceCalculator.Sales.ISalesPriceCalculator>();
			var calculatorParameters = new PriceCalculator.Sales.SalesPriceCalculatorParameters
			{
				ProductId = parameters.ProductId,
				ProductVariantId = parameters.ProductId,
				CompanyId = source.CompanyId,
				AccountId = parameters.AccountId,
				Date = parameters.Date,
				Quantity = Decimal.One,
				CurrencyId = parameters.CurrencyId,
				CompanyCurrencyId = parameters.CompanyCurrencyId,
				InputCurrencyRate = parameters.InputCurrencyRate,
				CurrencyRate = parameters.CurrencyRate

			};
			var priceAndDiscount = calculator.Calculate(calculatorParameters);

			result.Price = priceAndDiscount.Price;
			result.CurrencyId = priceAndDiscount.CurrencyId;
			result.PricePerProductUnits = source.PricePerProductUnits;
		}
	}
}
