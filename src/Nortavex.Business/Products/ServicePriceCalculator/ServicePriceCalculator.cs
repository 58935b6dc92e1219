/*
 * Computes a service price by loading source data and running two rule chains against one shared
 * ServicePriceInfo. The price chain runs first, ordered from the most specific project price down
 * to the plain sales price, and the cost chain runs after it. Each chain is linked by
 * SetChainOfResponsibility and started at its first rule. How far it runs depends on each rule
 * calling ExecuteNext. If the loader rejects the parameters, an empty result is returned.
 */
using Nortavex.Business.Products.ServicePriceCalculator.Rules;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;

namespace Nortavex.Business.Products.ServicePriceCalculator
{
    public class ServicePriceCalculator : IServicePriceCalculator
    {
        private ICurrencyCalculator CurrencyCalculator { get; }

        private IServiceDataLoader Loader { get; }

        public ServicePriceCalculator(IServiceDataLoader loader, ICurrencyCalculator currencyCalculator)
        {
            this.Loader = loader;
            this.CurrencyCalculator = currencyCalculator;
        }

        public ServicePriceInfo Calculate(ServicePriceCalculatorParameters parameters)
        {
            var source = Loader.Load(parameters);
            
            if (source == null)
            {
                return new ServicePriceInfo();
            }

            // Uses the account's price group from the source, or group one when none was found.
            // The project price group is not considered here.
            PriceGroupNumber priceGroupNumber = GetPriceGroupNumber(parameters, source);
            
            var priceStrategyRules = GetPriceStrategy(priceGroupNumber);
            var result = new ServicePriceInfo();
            
            if (priceStrategyRules.Any())
            {
                // The rules are newly built instances, so they must be linked before the first one
                // can pass control on.
                SetChainOfResponsibility(priceStrategyRules);
                priceStrategyRules.First().Execute(result, source, parameters);
            }

            // Cost rules run on the same result object after the price chain has finished.
            var costStrategyRules = GetCostStrategy();
            if (costStrategyRules.Any())
            {
                SetChainOfResponsibility(costStrategyRules);
                costStrategyRules.First().Execute(result, source, parameters);
            }

            return result;
        }
        
        protected virtual PriceGroupNumber GetPriceGroupNumber(ServicePriceCalculatorParameters parameters, ServicePriceCalculatorSource source)
        {
            if (source.PriceGroupNumber != default(PriceGroupNumber))
            {
                return source.PriceGroupNumber;
            }

            return PriceGroupNumber.GroupOne;
        }

        protected void SetChainOfResponsibility(IEnumerable<Rules.Rule> rules)
        {
            if (!rules.Any())
            {
                return;
            }

            // Links the rules in enumeration order: A, B, C become A→B→C, and C keeps whatever
            // Next it had. The first iteration does nothing because previous equals current.
            Rules.Rule previous = rules.First();
            foreach (var current in rules)
            {
                if (previous != current)
                {
                    previous.SetNext(current);
                    previous = current;
                }
            }
        }

        protected virtual IEnumerable<Rule> GetPriceStrategy(PriceGroupNumber priceGroupNumber)
        {
            // Order is priority: project prices from most to least specific, then personnel and
            // team prices for the chosen group, then the sales price.
            return new List<Rule>
            {
                new UseProjectPriceForProductAndPersonnelRule(),
                new UseProjectPriceForPersonnelRule(),
                new UseProjectPriceForProductRule(),
                new UsePersonnelPriceRule(priceGroupNumber, CurrencyCalculator),
                new UseTeamPriceRule(priceGroupNumber, CurrencyCalculator),
                new UseSalesPriceRule(),
            };
        }
        
        protected virtual IEnumerable<Rule> GetCostStrategy()
        {
            return new List<Rule>
            {
                new UseWorkCostRule(CurrencyCalculator)
            };
        }

        /// <summary>
        /// Returns the first nonzero value among explicit, account and user language numbers. For
        /// example, (0, 2, 1) gives 2 and (0, 0, 1) gives 1.
        /// </summary>
        protected int SelectLanguageNumber(int languageNumber, int accountLanguageNumber, int currentUserLanguageNumber)
        {
            if (languageNumber != 0)
            {
                return languageNumber;
            }

            if (accountLanguageNumber != 0)
            {
                return accountLanguageNumber;
            }

            return currentUserLanguageNumber;
        }
    }
}
