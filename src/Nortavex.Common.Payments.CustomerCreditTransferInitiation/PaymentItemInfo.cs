using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// One payment of a message: amount, parties, kind of payment and execution date.
    /// </summary>
    public class PaymentItemInfo
    {
        /// <summary>
        /// Id of the paid document; written as instruction and end-to-end id.
        /// </summary>
        public long DocumentId { get; set; }

        public decimal Amount { get; set; }

        public string CurrencyCode { get; set; }

        public PaymentType PaymentType { get; set; }

        public PaymentChargingRule PaymentChargingRule { get; set; }

        /// <summary>
        /// Requested execution date.
        /// </summary>
        public DateTime ProcessingDate { get; set; }

        public bool IsSalaryPayment { get; set; }

        /// <summary>
        /// Unstructured remittance text for the creditor.
        /// </summary>
        public string NotificationToCreditor { get; set; }

        public DebtorInfo Debtor { get; set; }

        public CreditorInfo Creditor { get; set; }
    }
}
