/*
 * Checks what PaymentValidator reports for messages built from the shared payment data. Each test
 * builds a message from items, runs a newly built validator over it and collects the reported
 * exceptions. Most cases take a valid item, change one field and expect exactly one error naming
 * that change. Other cases cover a missing debtor or creditor, an empty message, and items that
 * disagree on currency or debtor account. The last test checks the data provider's decimal-place
 * table on its own.
 */
using System;
using System.Linq;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Xunit;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Tests
{
    public class PaymentValidatorTests
    {
        private static Exception[] Validate(params PaymentItemInfo[] items)
        {
            // A new validator is built on each call with the default data provider and IBAN
            // validator, so no state carries over between calls.
            var validator = new PaymentValidator(new DefaultPaymentGenerationDataProvider(), new IbanValidator());
            // The items are wrapped in one message, and the errors are gathered into an array so
            // tests can count and index them.
            return validator.Validate(Payments.Message(items)).ToArray();
        }

        [Fact]
        public void AcceptsValidPaymentsOfEachReferenceKind()
        {
            // Both items are in EUR and share debtor account 7, so putting them in one message
            // adds no error that spans items.
            Assert.Empty(Validate(Payments.Sepa(), Payments.DomesticScor()));
            // The CHF item is checked alone because next to a EUR item it would add a currency
            // error.
            Assert.Empty(Validate(Payments.DomesticQr()));
        }

        [Theory]
        [InlineData("bad creditor IBAN check digit", "ErrorIbanCheckDigit")]
        [InlineData("QR-IBAN without QR reference", "ErrorNonQRIIDRange")]
        [InlineData("QR reference on a plain IBAN", "Only SCOR reference number")]
        [InlineData("bad SCOR check digits", "Only SCOR reference number")]
        [InlineData("bad QR reference check digit", "Only ISR reference number")]
        [InlineData("QR reference with spaces", "Only ISR reference number")]
        [InlineData("more decimals than EUR has", "Decimal places for currency EUR")]
        [InlineData("BIC and clearing number for the debtor bank", "two debtor identifiers")]
        public void RefusesPaymentWithOneError(string problem, string expected)
        {
            // Each case changes one field of the valid SCOR item, or of the QR item, so exactly
            // one error is expected.
            var item = Payments.DomesticScor();
            switch (problem)
            {
                case "bad creditor IBAN check digit":
                    // Only the IBAN check digits change, from 56 to 57.
                    item.Creditor.Iban = "CH5704835012345678009";
                    break;
                case "QR-IBAN without QR reference":
                    // The QR-IBAN of the QR item is used while the SCOR reference is kept.
                    item.Creditor.Iban = "CH4431999123000889012";
                    break;
                case "QR reference on a plain IBAN":
                    item.Creditor.ReferenceNumber = "210000000003139471430009017";
                    break;
                case "bad SCOR check digits":
                    // Only the RF check digits change, from 18 to 19.
                    item.Creditor.ReferenceNumber = "RF19539007547034";
                    break;
                case "bad QR reference check digit":
                    item = Payments.DomesticQr();
                    // Only the last digit of the QR item's reference changes, from 7 to 8.
                    item.Creditor.ReferenceNumber = "210000000003139471430009018";
                    break;
                case "QR reference with spaces":
                    item = Payments.DomesticQr();
                    // These are the same digits as the valid QR reference, grouped by spaces, and
                    // they are still refused.
                    item.Creditor.ReferenceNumber = "21 00000 00003 13947 14300 09017";
                    break;
                case "more decimals than EUR has":
                    item.Amount = 10.125M;
                    break;
                case "BIC and clearing number for the debtor bank":
                    // The debtor already has a BIC, so adding a clearing number gives it two
                    // identifiers.
                    item.Debtor.ClearingNumber = "230";
                    break;
            }

            var error = Assert.Single(Validate(item));
            // IBAN errors are matched on their Code, and all other errors on their Message text.
            var message = error is IbanException ibanError ? ibanError.Code : error.Message;
            Assert.Contains(expected, message);
        }

        [Theory]
        [InlineData("Debtor")]
        [InlineData("Creditor")]
        public void PaymentWithoutAnAccountGivesTheMissingAccountError(string account)
        {
            var item = Payments.Sepa();
            if (account == "Debtor")
                item.Debtor = null;
            else
                item.Creditor = null;

            var error = Assert.Single(Validate(item));
            // ParamName must equal the name of the property that was set to null.
            Assert.Equal(account, Assert.IsType<ArgumentNullException>(error).ParamName);
        }

        [Fact]
        public void EmptyMessageGivesOnlyTheEmptyError()
        {
            // With no items the message has an empty Items list, and only the empty-property error
            // is expected.
            var error = Assert.Single(Validate());
            Assert.IsType<EmptyPropertyException>(error);
        }

        [Fact]
        public void MessageMustKeepToOneCurrencyAndOneDebtorAccount()
        {
            var chf = Payments.DomesticQr();
            var eur = Payments.DomesticScor();
            // The shared debtor has account 7, so the second item now uses a different account.
            eur.Debtor.BankAccountId = 8;

            var errors = Validate(chf, eur);

            // The currency error must come before the debtor-account error.
            Assert.Equal(2, errors.Length);
            Assert.IsType<CurrencyException>(errors[0]);
            Assert.IsType<DebtorBankAccountException>(errors[1]);
        }

        [Theory]
        [InlineData("CHF", 2)]
        [InlineData("JPY", 0)]
        [InlineData("BHD", 3)]
        [InlineData("XAU", 0)]
        [InlineData("QQQ", 2)]
        public void CurrencyDecimalPlacesComeFromTheIso4217Table(string currencyCode, byte expected)
        {
            // Unknown codes such as QQQ fall back to two places, while XAU has none.
            Assert.Equal(expected, new DefaultPaymentGenerationDataProvider().GetCurrencyDecimalPlaces(currencyCode));
        }
    }
}
