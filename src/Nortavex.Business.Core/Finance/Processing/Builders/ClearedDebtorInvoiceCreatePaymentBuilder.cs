/*
 * Builds a debtor payment for a given invoice. The invoice's AccountId goes to
 * CreateDebtorPaymentBuilder, and the invoice itself stays available through Invoice.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class ClearedDebtorInvoiceCreatePaymentBuilder : CreateDebtorPaymentBuilder
    {
        public ClearedDebtorInvoiceCreatePaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, DebtorInvoice invoice) 
            : base(loader, bankTransaction, invoice.AccountId)
        {
            Invoice = invoice;
        }

        public DebtorInvoice Invoice { get; }
    }
}
