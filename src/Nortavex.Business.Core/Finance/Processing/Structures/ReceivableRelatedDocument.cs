
/*
 * Defines the document kinds that feed finance processing; each one overrides the sign its amount
 * takes against the booked document and says whether it is a debtor or creditor document.
 * Invoices, refunds, reminders and dunning notices take the opposite sign, while payments and
 * credit notes take the same sign. The three kinds that implement IPaymentOrderItemDocument each
 * carry a PaymentOrderId and expose an AmountDue for payment orders.
 */
namespace Nortavex.Business.Finance.Processing.Structures
{
    /// <summary>
    /// A BalanceSign of -1 means the amount takes the opposite sign to the booked document, and 1
    /// means the same sign.
    /// </summary>
    public class DebtorDunningNotice : DocumentData
    {
        public override int BalanceSign => -1;
        public override DocumentType DocumentType => DocumentType.DebtorDocument;
    }

    /// <summary>
    /// Uses the base sign and type defaults.
    /// </summary>
    public class ClearingGeneratedDocument : DocumentData
    {
    }

    public class CreditorInvoice : DocumentData, IPaymentOrderItemDocument
    {
        /// <summary>
        /// A value of zero or less turns off every discount step in GetAmountDueByDate.
        /// </summary>
        public decimal CashDiscount { get; set; }
        public System.DateTime CashDiscountValidUntilDate { get; set; }
        public long CashDiscountFinancialAccountId { get; set; }

        public long PaymentOrderId { get; set; }


        public override int BalanceSign => -1;

        public override DocumentType DocumentType => DocumentType.CreditorDocument;

        /// <summary>
        /// The discount is subtracted here without looking at any date; GetAmountDueByDate is the
        /// variant that checks the payment date.
        /// </summary>
        public decimal AmountDue => Amount - CashDiscount;

        /// <summary>
        /// The discount applies up to and including its valid until date; e.g. 100 with a 2
        /// discount paid on time gives 98.
        /// </summary>
        public decimal GetAmountDueByDate(System.DateTime paymentDate)
        {
            var amountDue = Amount;

            // With no positive discount the full Amount is returned and the valid until date is
            // not checked at all.
            if (CashDiscount > 0)
            {
                // A discount whose valid until date falls before the document date is rejected.
                if (CashDiscountValidUntilDate < DocumentDate)
                {
                    // This only fires when a positive discount is set, so a discount-free invoice
                    // with an unset date still works.
                    throw new System.InvalidOperationException("Cash discount requires a valid until date");
                }

                // A payment after the valid until date keeps the full amount: 100 with a 2
                // discount valid until the 10th and paid on the 11th gives 100.
                if (CashDiscountValidUntilDate >= paymentDate)
                {
                    amountDue -= CashDiscount;
                }
            }

            return amountDue;
        }
    }

    /// <summary>
    /// Has the same discount fields as CreditorInvoice but no AmountDue or payment order link.
    /// </summary>
    public class DebtorInvoice : DocumentData
    {
        public decimal CashDiscount { get; set; }
        public System.DateTime CashDiscountValidUntilDate { get; set; }
        public long CashDiscountFinancialAccountId { get; set; }

        public override int BalanceSign => -1;
        public override DocumentType DocumentType => DocumentType.DebtorDocument;
    }

    public class DebtorReminder : DocumentData
    {
        public override int BalanceSign => -1;
        public override DocumentType DocumentType => DocumentType.DebtorDocument;
    }

    public class DebtorRefund : DocumentData, IPaymentOrderItemDocument
    {
        public long PaymentOrderId { get; set; }
        public override int BalanceSign => -1;
        public override DocumentType DocumentType => DocumentType.DebtorDocument;
        /// <summary>
        /// A refund has no discount, so the whole Amount is due.
        /// </summary>
        public decimal AmountDue => Amount;
    }

    public class CreditorRefund : DocumentData
    {
        public override int BalanceSign => -1;
        public override DocumentType DocumentType => DocumentType.CreditorDocument;
    }

    public class CreditorPayment : DocumentData
    {
        public override int BalanceSign => 1;

        public override DocumentType DocumentType => DocumentType.CreditorDocument;
    }

    /// <summary>
    /// Leaves BalanceSign at the base default.
    /// </summary>
    public class CreditorPaymentDraft : DocumentData, IPaymentOrderItemDocument
    {
        public long PaymentOrderId { get; set; }
        public override DocumentType DocumentType => DocumentType.CreditorDocument;
        /// <summary>
        /// A draft has no discount, so AmountDue is just Amount.
        /// </summary>
        public decimal AmountDue => Amount;
    }

    public class DebtorPayment : DocumentData
    {
        public override int BalanceSign => 1;

        public override DocumentType DocumentType => DocumentType.DebtorDocument;
    }

    public class DebtorCreditNote : DocumentData
    {
        public override int BalanceSign => 1;
        public override DocumentType DocumentType => DocumentType.DebtorDocument;
    }

    public class CreditorCreditNote : DocumentData
    {
        public override int BalanceSign => 1;
        public override DocumentType DocumentType => DocumentType.CreditorDocument;
    }
}
