/*
 * Takes the lowest project price set for a product without personnel and labels it with the
 * requested currency without conversion. Otherwise it passes control to the next rule.
 */
using System.Linq;
using Nortavex.Business.Products;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
	/// <summary>
	/// Uses data resolved by <see cref="Nortavex.Business.Products.ServicePriceCalculator.Rules.FindProjectPriceForProductRule"/>. No change of currency is performed.
	/// </summary>
	public class UseProjectPriceForProductRule : Rule
	{
		public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
		{
			// Only entries with PersonnelId zero and ProductId non-zero count, so prices 50 and 45
			// give 45.
			var matchingPrices = source.ProjectPrices.Where(x => x.PersonnelId == 0 && x.ProductId != 0).Select(x => x.Price);

			if (matchingPrices.Any())
			{
				var minPrice = matchingPrices.Min();
				result.CurrencyId = parameters.CurrencyId;
				result.Price = minPrice;
				result.PricePerProductUnits = source.PricePerProductUnits;
			}
			else
			ExecuteNext(result, source, parameters);
		}
	}
}
