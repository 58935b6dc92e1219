/*
 * Holds a document's exchange rates for five currencies (input, company, financial account,
 * document and bank account) together with the currency ids, which are fixed at construction.
 * After construction, rates change only through SetBankAccountCurrencyRate. That method takes a
 * new bank account rate and, depending on which ids match the calculator's base currency or each
 * other, recomputes the dependent rates. It then rounds all five rates through the calculator.
 */
using System;

namespace Nortavex.Business.Finance.CurrencyRate
{
    public class DocumentCurrencyRates
    {
        public decimal InputCurrencyRate { get; private set; }
        public decimal CompanyCurrencyRate { get; private set; }
        public decimal FinancialAccountCurrencyRate { get; private set; }
        public decimal DocumentCurrencyRate { get; private set; }
        public decimal BankAccountCurrencyRate { get; private set; }

        public long CompanyCurrencyId { get; }
        public long FinancialAccountCurrencyId { get; }
        public long DocumentCurrencyId { get; }
        public long BankAccountCurrencyId { get; }

        public DocumentCurrencyRates(
            decimal inputCurrencyRate,
            decimal companyCurrencyRate,
            decimal financialAccountCurrencyRate,
            decimal documentCurrencyRate,
            decimal bankAccountCurrencyRate,

            long companyCurrencyId,
            long financialAccountCurrencyId,
            long documentCurrencyId,
            long bankAccountCurrencyId
        )
        {
            InputCurrencyRate = inputCurrencyRate;
            CompanyCurrencyRate = companyCurrencyRate;
            FinancialAccountCurrencyRate = financialAccountCurrencyRate;
            DocumentCurrencyRate = documentCurrencyRate;
            BankAccountCurrencyRate = bankAccountCurrencyRate;

            CompanyCurrencyId = companyCurrencyId;
            FinancialAccountCurrencyId = financialAccountCurrencyId;
            DocumentCurrencyId = documentCurrencyId;
            BankAccountCurrencyId = bankAccountCurrencyId;
        }

        public void SetBankAccountCurrencyRate(decimal rate, ICurrencyCalculator currencyCalculator)
        {
            var baseCurrencyId = currencyCalculator.BaseCurrency.Id;

            // Zero is rejected because rate is a divisor in the branch where the bank account
            // currency is not the base currency.
            if (rate == 0)
            {
                throw new ArgumentException("Rate can not be 0.");
            }

            // When the document and bank account currencies are the same, only a rate of exactly 1
            // is accepted.
            if (DocumentCurrencyId == BankAccountCurrencyId && rate != 1)
            {
                throw new ArgumentException("Rate between same currencies can not differ from 1.");
            }

            // When the bank account is in the base currency, the given rate becomes the document
            // rate directly, and the company, input and financial account rates follow from it.
            if (BankAccountCurrencyId == baseCurrencyId)
            {
                DocumentCurrencyRate = rate;
                if (CompanyCurrencyId == baseCurrencyId)
                {
                    InputCurrencyRate = rate;
                }
                else
                {
                    // Divides by the current InputCurrencyRate, which must therefore be nonzero;
                    // for example, rate 1.2 with InputCurrencyRate 0.8 gives 1.5.
                    CompanyCurrencyRate = rate / InputCurrencyRate;
                }

                if (FinancialAccountCurrencyId == DocumentCurrencyId)
                {
                    FinancialAccountCurrencyRate = rate;
                }
            }
            else
            {
                // When the bank account is not in the base currency, its rate is derived from the
                // current document rate; for example, DocumentCurrencyRate 1.2 and rate 0.6 give
                // 2.0.
                BankAccountCurrencyRate = DocumentCurrencyRate / rate;

                if (FinancialAccountCurrencyId == BankAccountCurrencyId)
                {
                    FinancialAccountCurrencyRate = BankAccountCurrencyRate;
                }

                // A company currency equal to the bank account currency takes the derived rate,
                // and the raw rate becomes the input rate.
                if (CompanyCurrencyId == BankAccountCurrencyId)
                {
                    CompanyCurrencyRate = BankAccountCurrencyRate;
                    InputCurrencyRate = rate;
                }
            }

            // Rounding comes after every derivation and applies to all five rates, including any
            // that this call did not change.
            RoundCurrencyRates(currencyCalculator);
        }

        private void RoundCurrencyRates(ICurrencyCalculator currencyCalculator)
        {
            InputCurrencyRate = currencyCalculator.RoundExchangeRate(InputCurrencyRate);
            CompanyCurrencyRate = currencyCalculator.RoundExchangeRate(CompanyCurrencyRate);
            FinancialAccountCurrencyRate = currencyCalculator.RoundExchangeRate(FinancialAccountCurrencyRate);
            DocumentCurrencyRate = currencyCalculator.RoundExchangeRate(DocumentCurrencyRate);
            BankAccountCurrencyRate = currencyCalculator.RoundExchangeRate(BankAccountCurrencyRate);
        }
    }
}
