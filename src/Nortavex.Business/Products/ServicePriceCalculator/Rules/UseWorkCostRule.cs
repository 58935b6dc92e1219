/*
 * Fills the result's costs, not its price, from the work cost in the source. That cost is treated
 * as stored in the base currency and converted into the requested currency. Without a work cost
 * the next rule runs instead.
 */
using System;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
    /// <summary>
    /// Uses data resolved by <see cref="Nortavex.Business.Products.ServicePriceCalculator.Rules.FindCostByPersonnelAndProductRule"/> or similar rule. Changes currency if necessary.
    /// </summary>
    public class UseWorkCostRule : Rule
    {
		private readonly ICurrencyCalculator currencyCalculator;

		public UseWorkCostRule(ICurrencyCalculator currencyCalculator)
		{
			this.currencyCalculator = currencyCalculator;
		}
	    public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
	    {
			if (source.WorkCost == null)
			{
				ExecuteNext(result, source, parameters);
				return;
			}

			var workCost = source.WorkCost;
		    // A non-zero CurrencyRate is inverted and applied directly (rate 4 gives 0.25); a zero
		    // rate converts through Change by company.
		    result.Costs = parameters.CurrencyRate != Decimal.Zero ? currencyCalculator.ChangeUsingRate(workCost.Price, currencyCalculator.BaseCurrency.Id, parameters.CurrencyId, ((Decimal.One / parameters.CurrencyRate))) : currencyCalculator.Change(workCost.Price, currencyCalculator.BaseCurrency.Id, parameters.CurrencyId, source.CompanyId);
			result.CostPerProductUnits = source.CostsPerProductUnits;
	    }
    }
}
