/*
 * Computes a sales price and discount. It loads the source data for the given parameters, then
 * resolves a price group, a customer discount group and the display languages. It then builds an
 * ordered list of rules, links each rule to the one after it, and runs the first. Each rule either
 * settles the result or hands it to the next. Customer prices come first, then special prices,
 * then four discount kinds from most to least specific.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Products.PriceCalculator;
using Nortavex.Business.Products.PriceCalculator.Sales.Rules;
using Nortavex.Business.Taxes;

namespace Nortavex.Business.Products.PriceCalculator.Sales
{
    public class SalesPriceCalculator : ISalesPriceCalculator
    {
        private ICurrencyCalculator CurrencyCalculator { get; }
        private ITaxCalculator TaxCalculator { get; }
        private ISalesDataLoader Loader { get; }

        public SalesPriceCalculator(ITaxCalculator taxCalculator, ISalesDataLoader loader, ICurrencyCalculator currencyCalculator)
        {
            TaxCalculator = taxCalculator;
            Loader = loader;
            CurrencyCalculator = currencyCalculator;
        }

        /// <summary>
        /// Calculates price
        /// </summary>
        public PriceAndDiscount Calculate(SalesPriceCalculatorParameters parameters)
        {
            var source = Loader.Load(parameters);

            // With nothing loaded, an empty result is returned and no rule runs.
            if (source == null)
                return new PriceAndDiscount();

            var discountTranslationHelper = GetDiscountTranslationHelper(parameters, source);
            var priceGroupNumber = GetPriceGroupNumber(parameters, source);
            var groupId = GetDiscountGroupId(parameters, source);
            var strategy = GetStrategy(discountTranslationHelper, priceGroupNumber, groupId);
            var result = new PriceAndDiscount();
            // The check guards against an override of GetStrategy that returns no rules. In that
            // case the empty result is returned.
            if (strategy.Any())
            {
                SetChainOfResponsibility(strategy);
                strategy.First().Execute(result, source, parameters);
            }
            return result;
        }

        protected virtual PriceGroupNumber GetPriceGroupNumber(SalesPriceCalculatorParameters parameters, SalesPriceCalculatorSource source)
        {
            // The loaded price group takes priority over the account's price group. If neither is
            // set, group one is used.
            if (source.PriceGroupNumber != default(PriceGroupNumber))
                return source.PriceGroupNumber;

            if (source.AccountPriceGroupNumber != default(PriceGroupNumber))
                return source.AccountPriceGroupNumber;

            return PriceGroupNumber.GroupOne;
        }

        protected virtual long GetDiscountGroupId(SalesPriceCalculatorParameters parameters, SalesPriceCalculatorSource source)
        {
            // An explicit discount group in the parameters wins over the customer's. If neither is
            // set the result is 0, and then the group-specific discount rules can only match
            // discounts whose group id is 0.
            if (parameters.DiscountGroupId != 0)
                return parameters.DiscountGroupId;

            if (source.CustomerDiscountGroupId != 0)
                return source.CustomerDiscountGroupId;

            return 0;
        }

        protected virtual IDiscountTranslationHelper GetDiscountTranslationHelper(SalesPriceCalculatorParameters parameters, SalesPriceCalculatorSource source)
        {
            // The first argument is the first non-zero of the loaded, account and current-user
            // language numbers. The second is always the current user's language.
            return new DiscountTranslationHelper(
                SelectLanguageNumber(source.LanguageNumber, source.AccountLanguageNumber, source.CurrentUserLanguageNumber),
                source.CurrentUserLanguageNumber);
        }

        protected void SetChainOfResponsibility(IEnumerable<Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>> rules)
        {
            if (!rules.Any())
                return;

            // Because previous starts as the first rule, the first loop pass compares equal and is
            // skipped. Each later rule then becomes the next of the one before it, so A, B, C are
            // linked A to B to C.
            var previous = rules.First();
            foreach (var rule in rules)
            {
                if (previous != rule)
                {
                    previous.SetNext(rule);
                    previous = rule;
                }
            }
        }

        protected virtual IEnumerable<Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>> GetStrategy(
            IDiscountTranslationHelper discountTranslationHelper,
            PriceGroupNumber priceGroupNumber,
            long discountGroupId)
        {
            // A List is returned so that enumerating it again in SetChainOfResponsibility and in
            // Calculate yields the same instances that were linked. An override that builds new
            // rules on every enumeration would run an unlinked first rule.
            return new List<Rule<SalesPriceCalculatorSource, SalesPriceCalculatorParameters>>
            {
                new UseCustomerPriceRule(TaxCalculator),
                new UseScalePriceRule(TaxCalculator, priceGroupNumber),
                new UseProductGroupCustomerGroupDiscountRule(discountTranslationHelper, priceGroupNumber, discountGroupId),
                new UseCustomerGroupDiscountRule(discountTranslationHelper, priceGroupNumber, discountGroupId),
                new UseProductDiscountRule(discountTranslationHelper, priceGroupNumber, discountGroupId),
                new UseProductGroupDiscountRule(discountTranslationHelper, priceGroupNumber, discountGroupId)
            };
        }

        protected int SelectLanguageNumber(int languageNumber, int accountLanguageNumber, int currentUserLanguageNumber)
        {
            // For example, (0, 7, 3) returns 7 and (0, 0, 3) returns 3. The current user's number
            // is the last fallback, even if it is 0.
            if (languageNumber != 0)
                return languageNumber;

            if (accountLanguageNumber != 0)
                return accountLanguageNumber;

            return currentUserLanguageNumber;
        }
    }
}
