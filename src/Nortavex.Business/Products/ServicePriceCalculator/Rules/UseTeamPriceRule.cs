/*
 * Prices a service from non-zero team prices of one price group. Prices already in the requested
 * currency win outright; only when none exist are all prices converted and the lowest converted
 * value taken. With no team price at all the next rule runs.
 */
using System;
using System.Linq;
using Nortavex.Business.Products;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
    /// <summary>
    /// Uses prices from source.Prices resolved by<see cref="Nortavex.Business.Products.ServicePriceCalculator.Rules.FindPriceByPriceGroupRule"/>
    /// </summary>
    public class UseTeamPriceRule : Rule
    {
		private readonly PriceGroupNumber priceGroupNumber;
		private readonly ICurrencyCalculator currencyCalculator;
		public UseTeamPriceRule(PriceGroupNumber priceGroupNumber, ICurrencyCalculator currencyCalculator)
		{
			this.priceGroupNumber = priceGroupNumber;
			this.currencyCalculator = currencyCalculator;
		}
	    public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
	    {
		    var prices = source.Prices.Where(x => x.PriceType == ServicePriceType.Team && x.Price != Decimal.Zero && x.GroupNumber == priceGroupNumber).ToArray();

			if (!prices.Any())
			{
				ExecuteNext(result, source, parameters);
				return;
			}

		    result.CurrencyId = parameters.CurrencyId;
		    result.PricePerProductUnits = source.PricePerProductUnits;

		    // A match in the target currency is used even if another currency would convert lower:
		    // 100 in the target currency beats 80 in a foreign one.
		    var exactMatches = prices.Where(x => x.CurrencyId == parameters.CurrencyId).ToArray();

			if (exactMatches.Any())
			{
				result.Price = exactMatches.Min(x => x.Price);
			}
			else
			{
				result.Price = prices.Select(x => ChangeToTargetCurrency(x, parameters, source.CompanyId)).Min();
			}
	    }

		protected Decimal ChangeToTargetCurrency(ServicePriceData price, ServicePriceCalculatorParameters parameters, Int64 companyId)
		{
			var priceCurrencyId = price.CurrencyId;
			var exchangeRate = new Decimal(0);
			
			// Base currency uses CurrencyRate and company currency uses InputCurrencyRate; both
			// are inverted, so a rate of 2 passes 0.5. Any other currency, or a zero rate,
			// converts through Change by company.
			if (priceCurrencyId == currencyCalculator.BaseCurrency.Id)
				exchangeRate = parameters.CurrencyRate;
			else if (priceCurrencyId == parameters.CompanyCurrencyId)
				exchangeRate = parameters.InputCurrencyRate;

			return (exchangeRate != Decimal.Zero) ? currencyCalculator.ChangeUsingRate(price.Price, priceCurrencyId, parameters.CurrencyId, (Decimal.One / exchangeRate)) : currencyCalculator.Change(price.Price, priceCurrencyId, parameters.CurrencyId, companyId);
		}
    }
}
