/*
 * Data for one payment order item: bank account, order, document, status, currency and rate,
 * payment and instruction dates and amount. BankTransaction reads its account, currency, rate,
 * amount and payment date.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.PaymentOrders;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class PaymentOrderItem
    {
        public long Id { get; set; }
        public long BankAccountId { get; set; }
        public Structures.BankAccount BankAccount { get; set; }
        public long PaymentOrderId { get; set; }
        public long DocumentId { get; set; }
        public string DocumentNumber { get; set; }
        public PaymentOrderItemStatus Status { get; set; }

        public long CurrencyId { get; set; }
        public decimal CurrencyRate { get; set; }
        public DateTime PaymentDate { get; set; }
        public DateTime InstructionDate { get; set; }
        public decimal Amount { get; set; }

        /// <summary>
        /// Created empty by the constructor, so callers can add warnings without a null check.
        /// </summary>
        public List<string> Warnings;

        public PaymentOrderItem()
        {
            Warnings = new List<string>();
        }
    }
}
