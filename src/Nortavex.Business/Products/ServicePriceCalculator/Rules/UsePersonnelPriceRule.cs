/*
 * Prices a service from the lowest non-zero employee price of one price group and converts it into
 * the requested currency. When no such price exists, the next rule in the chain decides instead.
 */
using System;
using System.Linq;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
    /// <summary>
    /// Uses prices from source.Prices provided by<see cref="Nortavex.Business.Products.ServicePriceCalculator.Rules.FindPriceByPriceGroupRule"/>
    /// </summary>

    public class UsePersonnelPriceRule : Rule
    {
	    private readonly PriceGroupNumber priceGroupNumber;
	    private readonly ICurrencyCalculator currencyCalculator;
	    public UsePersonnelPriceRule(PriceGroupNumber priceGroupNumber, ICurrencyCalculator currencyCalculator)
	    {
		    this.priceGroupNumber = priceGroupNumber;
		    this.currencyCalculator = currencyCalculator;
	    }
        public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
        {
	        var prices = source.Prices.Where(x => x.PriceType == ServicePriceType.Employee && x.Price != Decimal.Zero && x.GroupNumber == priceGroupNumber);

			if (!prices.Any())
			{
				ExecuteNext(result, source, parameters);
				return;
			}
			

			// Keeps the first lowest price, because the comparison is strict: prices 12, 10, 10
			// select the first 10.
			var minPrice = prices.Aggregate((ServicePriceData) null, (curMin, x) => (curMin == null || x.Price < curMin.Price ? x : curMin));

			var priceCurrencyId = minPrice.CurrencyId;
			var exchangeRate = new Decimal(0);
			
			// Only prices in the base or company currency take a rate from the parameters. Other
			// currencies, or a rate of zero, fall back to Change by company.
			if (priceCurrencyId == currencyCalculator.BaseCurrency.Id)
				exchangeRate = parameters.CurrencyRate;
			else if (priceCurrencyId == parameters.CompanyCurrencyId)
				exchangeRate = parameters.InputCurrencyRate;

			result.CurrencyId = parameters.CurrencyId;
			result.PricePerProductUnits = source.PricePerProductUnits;

			// The stored rate is inverted before use, so a rate of 4 passes 0.25 to
			// ChangeUsingRate.
			result.Price = (exchangeRate != Decimal.Zero) ? currencyCalculator.ChangeUsingRate(minPrice.Price, priceCurrencyId, parameters.CurrencyId, (Decimal.One / exchangeRate)) : currencyCalculator.Change(minPrice.Price, priceCurrencyId, parameters.CurrencyId, source.CompanyId);
        }
    }
}
