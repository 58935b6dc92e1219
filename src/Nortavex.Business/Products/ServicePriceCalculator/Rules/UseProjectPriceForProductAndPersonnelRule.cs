/*
 * Takes the lowest project price that names both personnel and product and labels it with the
 * requested currency without converting. When none exists the next rule in the chain runs.
 */
using System.Linq;
using Nortavex.Business.Products;

namespace Nortavex.Business.Products.ServicePriceCalculator.Rules
{
	/// <summary>
	/// Uses prices resolved by <see cref="Nortavex.Business.Products.ServicePriceCalculator.Rules.FindProjectPriceForProductAndPersonnelRule"/>.
	/// Does not perform any currency conversion.
	/// </summary>
	public class UseProjectPriceForProductAndPersonnelRule : Rule
	{
		public override void Execute(ServicePriceInfo result, ServicePriceCalculatorSource source, ServicePriceCalculatorParameters parameters)
		{
			var matchingPrices = source.ProjectPrices.Where(x => x.PersonnelId != 0 && x.ProductId != 0).Select(x => x.Price);

			if (matchingPrices.Any())
			{
				// Min is only reached after Any confirmed a match, since Min on an empty decimal
				// sequence throws.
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
