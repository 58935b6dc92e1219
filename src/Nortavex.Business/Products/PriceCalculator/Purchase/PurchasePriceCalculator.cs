/*
 * Works out a purchase price and discount for a product. The loader supplies the source data, and
 * a null result gives back an empty PriceAndDiscount. Otherwise four rules are built in a fixed
 * order: supplier price, scale price, product discount and product-group discount. The rules are
 * linked into a chain and only the first one is executed. Each rule fills part of the shared
 * result and then either stops or hands over to the next rule. The discount text language is the
 * first nonzero of the explicit language, the account language and the current user's language.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business;
using Nortavex.Business.Products.PriceCalculator.Purchase.Rules;

namespace Nortavex.Business.Products.PriceCalculator.Purchase
{
    public class PurchasePriceCalculator : IPurchasePriceCalculator
    {
        private ICurrencyCalculator CurrencyCalculator { get; }

        private Taxes.ITaxCalculator TaxCalculator { get; }

        private IPurchaseDataLoader Loader { get; }

        public PurchasePriceCalculator(Taxes.ITaxCalculator taxCalculator, IPurchaseDataLoader loader, ICurrencyCalculator currencyCalculator)
        {
            TaxCalculator = taxCalculator;
            Loader = loader;
            CurrencyCalculator = currencyCalculator;
        }

        /// <summary>
        /// The same result object passes through the whole chain, so each rule sees and can
        /// overwrite what earlier rules wrote.
        /// </summary>
        public PriceAndDiscount Calculate(PurchasePriceCalculatorParameters parameters)
        {
            var source = Loader.Load(parameters);
            if (source == null)
            {
                return new PriceAndDiscount();
            }

            var discountTranslationHelper = GetDiscountTranslationHelper(parameters, source);

            var strategy = GetStrategy(discountTranslationHelper);

            var result = new PriceAndDiscount();

            // Linking is skipped for an empty strategy because First() would throw on an empty
            // sequence.
            if (strategy.Any())
            {
                // The rules must be linked before the first one runs, so that ExecuteNext inside a
                // rule can reach the rules after it.
                SetChainOfResponsibility(strategy);
                strategy.First().Execute(result, source, parameters);
            }

            return result;
        }

        protected virtual IDiscountTranslationHelper GetDiscountTranslationHelper(PurchasePriceCalculatorParameters parameters, PurchasePriceCalculatorSource source)
        {
            return new DiscountTranslationHelper(SelectLanguageNumber(source.LanguageNumber, source.AccountLanguageNumber, source.CurrentUserLanguageNumber), source.CurrentUserLanguageNumber);
        }

        /// <summary>
        /// Walks the rules in order and links each to its successor. The first element is skipped
        /// by reference comparison with the running predecessor, so for [A, B, C] the calls are
        /// A.SetNext(B), then B.SetNext(C).
        /// </summary>
        protected void SetChainOfResponsibility(IEnumerable<Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>> rules)
        {
            if (!rules.Any())
            {
                return;
            }

            var first = rules.First();
            foreach (var rule in rules)
            {
                if (first != rule)
                {
                    first.SetNext(rule);
                    first = rule;
                }
            }
        }

        /// <summary>
        /// Order matters: a rule that returns without calling ExecuteNext hides every rule listed
        /// after it. Overriding this method changes which rules run and in which order.
        /// </summary>
        protected virtual IEnumerable<Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>> GetStrategy(IDiscountTranslationHelper discountTranslationHelper)
        {
            return new List<Rule<PurchasePriceCalculatorSource, PurchasePriceCalculatorParameters>>
            {
                new UseSupplierPriceRule(TaxCalculator),
                new UseScalePriceRule(TaxCalculator),

                new UseProductDiscountRule(discountTranslationHelper),
                new UseProductGroupDiscountRule(discountTranslationHelper)
            };
        }

        /// <summary>
        /// Zero means "not set". For example, (0, 3, 1) falls through the first check and returns
        /// 3. A result of zero is possible only when the current user's number is zero too.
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
