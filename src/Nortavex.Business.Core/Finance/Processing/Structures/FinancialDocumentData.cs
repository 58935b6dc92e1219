/*
 * Holds the header fields of a financial document: number, date, company and site, currency with
 * rate and amount, text and the debit and credit accounts.
 */
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class FinancialDocumentData : IDocumentIdProvider
    {
        /// <summary>
        /// Read through UniqueId, so it yields a meaningful id only after SetUniqueId has been
        /// called.
        /// </summary>
        public long DocumentId => UniqueId.Id;

        public ItemUniqueId UniqueId { get; private set; }
        public void SetUniqueId(ItemUniqueId uniqueId)
        {
            UniqueId = uniqueId;
        }

        public int DocumentNumber { get; set; }
        public DateTime DocumentDate { get; set; }

        public long CompanyId { get; set; }
        public long CompanySiteId { get; set; }

        public long CurrencyId { get; set; }
        public decimal CurrencyRate { get; set; }
        public decimal Amount { get; set; }

        public string Text { get; set; }

        public long DebitFinancialAccountId { get; set; }
        public long CreditFinancialAccountId { get; set; }
    }
}
