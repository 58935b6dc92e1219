/*
 * Holds the values for one payment: the document it pays, the amount and method, and the debtor,
 * the creditor and the creditor's bank, each split into name and address parts.
 * PaymentInstructionDocument.CreateLine returns a line that is empty but already in the document's
 * list, so the caller fills these properties afterwards and the filled values show through Lines.
 * Each value left unset keeps its type's default.
 */
namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// One payment of a payment instruction document.
    /// </summary>
    public class PaymentInstructionLine
    {
        /// <summary>
        /// The company's bank account the payment is made from (terpBankAccounts).
        /// </summary>
        public long DebtorBankAccountId { get; set; }

        public long DocumentId { get; set; }

        public string DocumentNumber { get; set; }

        public System.DateTime DocumentDate { get; set; }

        /// <summary>
        /// When left unset, this and DocumentDate are DateTime.MinValue rather than null, because a
        /// plain DateTime cannot express a missing date.
        /// </summary>
        public System.DateTime ProcessingDate { get; set; }

        /// <summary>
        /// Decimal holds amounts exactly in base ten; when unset it is 0.
        /// </summary>
        public decimal PaymentAmount { get; set; }

        /// <summary>
        /// When unset this is Iban, the first member of PaymentMethodType (value 0), so no line can
        /// be without a method.
        /// </summary>
        public PaymentMethodType PaymentMethod { get; set; }

        public string CurrencyCode { get; set; }

        public string DebtorLastName { get; set; }

        public string DebtorFirstName { get; set; }

        public string DebtorStreet { get; set; }

        public string DebtorHouseNumber { get; set; }

        public string DebtorPostalCode { get; set; }

        public string DebtorCity { get; set; }

        public string DebtorCountry { get; set; }

        public string DebtorIban { get; set; }

        public string DebtorBic { get; set; }

        public string DebtorBankAccountNumber { get; set; }

        public string CreditorLastName { get; set; }

        public string CreditorFirstName { get; set; }

        public string CreditorStreet { get; set; }

        public string CreditorHouseNumber { get; set; }

        public string CreditorPostalCode { get; set; }

        public string CreditorCity { get; set; }

        public string CreditorCountry { get; set; }

        public string CreditorIban { get; set; }

        public string CreditorBic { get; set; }

        public string CreditorPostalAccountNumber { get; set; }

        public string CreditorBankAccountNumber { get; set; }

        public bool CreditorPersonalDelivery { get; set; }

        public string CreditorClearingNumber { get; set; }

        public string CreditorBankIdentifierCode { get; set; }

        public string CreditorBankName { get; set; }

        public string CreditorBankStreet { get; set; }

        public string CreditorBankBuildingNumber { get; set; }

        public string CreditorBankPostalCode { get; set; }

        public string CreditorBankCity { get; set; }

        public string CreditorBankCountryCode { get; set; }

        public string CreditorBankCountryName { get; set; }

        public string CreditorEsrReferenceNumber { get; set; }

        public string NotificationToCreditor { get; set; }

        /// <summary>
        /// When unset, both this and DefaultPaymentChargingRule are SLEV, the first member of
        /// PaymentChargingRuleType; this class sets no link between the chosen rule and the default
        /// rule.
        /// </summary>
        public PaymentChargingRuleType PaymentChargingRule { get; set; }

        public PaymentChargingRuleType DefaultPaymentChargingRule { get; set; }

        public bool IsSalaryPayment { get; set; }
    }
}
