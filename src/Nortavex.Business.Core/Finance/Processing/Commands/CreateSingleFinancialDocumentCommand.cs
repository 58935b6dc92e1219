/*
 * Command that describes a single financial document with a debit and a credit item. It also acts
 * as the id provider for that document: whoever creates it calls SetUniqueId. Only then can
 * UniqueId be read, for example by a relation command that holds this object.
 */
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateSingleFinancialDocumentCommand : ICommand, Structures.IDocumentIdProvider
    {
        public long CompanyId { get; set; }
        public long CompanySiteId { get; set; }

        public DateTime DocumentDate { get; set; }
        public string Text { get; set; }
        public long CurrencyId { get; set; }
        public decimal CurrencyRate { get; set; }
        public decimal Amount { get; set; }

        public FinancialDocumentItemData DebitDocumentItemData { get; set; }
        public FinancialDocumentItemData CreditDocumentItemData { get; set; }

        private ItemUniqueId documentId;

        #region IDocumentIdProvider Members

        public void SetUniqueId(ItemUniqueId documentId)
        {
            this.documentId = documentId;
        }

        public ItemUniqueId UniqueId
        {
            get
            {
                // An empty id means the creating step has not run yet, so reading it throws
                // InvalidOperationException.
                if(documentId.IsEmpty)
                { throw new InvalidOperationException("Command should be executed before created document id can be retrieved"); }
                return this.documentId;
            }
        }
        #endregion
    }
}
