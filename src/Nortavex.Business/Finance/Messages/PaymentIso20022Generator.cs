using System.Linq;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Iso = Nortavex.Common.Payments.CustomerCreditTransferInitiation;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// The ISO 20022 customer credit transfer file (pain.001) of a payment instruction document,
    /// written by Iso.PaymentGenerator (which checks the payments first and throws an
    /// AggregateException of every problem it finds). Collective booking asks the bank for a
    /// detailed advice (CWD), single booking for none (NOA).
    /// </summary>
    public class PaymentIso20022Generator : IPaymentGenerator
    {
        private static readonly string[] DomesticCurrencies = { "CHF", "EUR" };

        private bool batchBooking;

        public void SetBatchBooking(bool batchBooking)
        {
            this.batchBooking = batchBooking;
        }

        public PaymentGeneratorResult GenerateXml(PaymentInstructionDocument paymentInstruction)
        {
            var payment = new Iso.PaymentInfo
            {
                MessageUniqueId = paymentInstruction.MessageUniqueId,
                Items = paymentInstruction.Lines.Select(ToPaymentItem).ToList()
            };
            PaymentInstructionLine first = paymentInstruction.Lines.FirstOrDefault();
            payment.SenderName = first == null ? null : JoinName(first.DebtorFirstName, first.DebtorLastName);

            var dataProvider = new Iso.DefaultPaymentGenerationDataProvider();
            var generator = new Iso.PaymentGenerator(
                batchBooking ? Iso.DebitAdviceType.CollectiveAdviceDetails : Iso.DebitAdviceType.SingleNoAdvice,
                dataProvider,
                new PaymentValidator(dataProvider, new IbanValidator()));

            string xml = generator.GenerateXmlData(payment);
            return new PaymentGeneratorResult(xml, payment.Count, payment.Items.Sum(x => x.Amount));
        }

        private static Iso.PaymentItemInfo ToPaymentItem(PaymentInstructionLine line)
        {
            return new Iso.PaymentItemInfo
            {
                DocumentId = line.DocumentId,
                Amount = line.PaymentAmount,
                CurrencyCode = line.CurrencyCode,
                PaymentType = GetPaymentType(line),
                PaymentChargingRule = GetChargingRule(line.PaymentChargingRule),
                ProcessingDate = line.ProcessingDate,
                IsSalaryPayment = line.IsSalaryPayment,
                NotificationToCreditor = line.NotificationToCreditor,
                Debtor = new Iso.DebtorInfo
                {
                    FirstName = line.DebtorFirstName,
                    LastName = line.DebtorLastName,
                    Street = line.DebtorStreet,
                    BuildingNumber = line.DebtorHouseNumber,
                    PostalCode = line.DebtorPostalCode,
                    City = line.DebtorCity,
                    Country = line.DebtorCountry,
                    Iban = line.DebtorIban,
                    Bic = line.DebtorBic,
                    BankAccountNumber = line.DebtorBankAccountNumber,
                    BankAccountId = line.DebtorBankAccountId
                },
                Creditor = new Iso.CreditorInfo
                {
                    FirstName = line.CreditorFirstName,
                    LastName = line.CreditorLastName,
                    Street = line.CreditorStreet,
                    BuildingNumber = line.CreditorHouseNumber,
                    PostalCode = line.CreditorPostalCode,
                    City = line.CreditorCity,
                    Country = line.CreditorCountry,
                    Iban = line.CreditorIban,
                    // The payment detail's own BIC, else its bank's.
                    Bic = string.IsNullOrEmpty(line.CreditorBic) ? NullIfEmpty(line.CreditorBankIdentifierCode) : line.CreditorBic,
                    BankAccountNumber = line.CreditorBankAccountNumber,
                    ClearingNumber = NullIfEmpty(line.CreditorClearingNumber),
                    PostalAccountNumber = line.CreditorPostalAccountNumber,
                    BankIdentifierCode = line.CreditorBankIdentifierCode,
                    BankCountryCode = line.CreditorBankCountryCode,
                    BankCountryName = line.CreditorBankCountryName,
                    BankPostalCode = line.CreditorBankPostalCode,
                    BankName = line.CreditorBankName,
                    BankCity = line.CreditorBankCity,
                    BankStreet = line.CreditorBankStreet,
                    BankBuildingNumber = line.CreditorBankBuildingNumber,
                    ReferenceNumber = NullIfEmpty(line.CreditorEsrReferenceNumber),
                    IsPersonalDelivery = line.CreditorPersonalDelivery,
                    IsQR = line.PaymentMethod == PaymentMethodType.SwissPaymentSlip && IsQrIban(line.CreditorIban)
                }
            };
        }

        /// <summary>
        /// A domestic IBAN payment is in national currency when it is in CHF or EUR (the currencies
        /// Iso.PaymentGenerator allows for it), else in foreign currency; a foreign IBAN is paid by SWIFT; a Swiss
        /// QR payment slip is a domestic payment in national currency.
        /// </summary>
        private static Iso.PaymentType GetPaymentType(PaymentInstructionLine line)
        {
            switch (line.PaymentMethod)
            {
                case PaymentMethodType.Sepa:
                    return Iso.PaymentType.Sepa;
                case PaymentMethodType.ForeignIban:
                    return Iso.PaymentType.Swift;
                case PaymentMethodType.Iban:
                    return DomesticCurrencies.Contains(line.CurrencyCode)
                        ? Iso.PaymentType.DomesticPaymentInNationalCurrency
                        : Iso.PaymentType.DomesticPaymentInForeignCurrency;
                default:
                    return Iso.PaymentType.DomesticPaymentInNationalCurrency;
            }
        }

        /// <summary>
        /// As the data provider gives them: OUR for the document's rule "paid by creditor", BEN for
        /// "paid by debtor", SHA shared. SLEV (the data provider's value for "no rule set") is no
        /// rule: Iso.PaymentGenerator then sets SLEV for SEPA and refuses a SWIFT or foreign-currency payment
        /// without one.
        /// </summary>
        private static Iso.PaymentChargingRule GetChargingRule(PaymentChargingRuleType rule)
        {
            switch (rule)
            {
                case PaymentChargingRuleType.OUR:
                    return Iso.PaymentChargingRule.PaidByCreditor;
                case PaymentChargingRuleType.BEN:
                    return Iso.PaymentChargingRule.PaidByDebtor;
                case PaymentChargingRuleType.SHA:
                    return Iso.PaymentChargingRule.BreakDownOfCosts;
                default:
                    return Iso.PaymentChargingRule.None;
            }
        }

        private static bool IsQrIban(string iban)
        {
            try
            {
                new IbanValidator().ValidateQRIban(iban);
                return true;
            }
            catch (IbanException)
            {
                return false;
            }
        }

        private static string JoinName(string firstName, string lastName)
        {
            return string.Join(" ", new[] { firstName, lastName }.Where(x => !string.IsNullOrEmpty(x)));
        }

        private static string NullIfEmpty(string value)
        {
            return string.IsNullOrEmpty(value) ? null : value;
        }
    }
}
