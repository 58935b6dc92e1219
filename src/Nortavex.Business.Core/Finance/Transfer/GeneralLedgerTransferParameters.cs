/*
 * Holds the date and the selected documents of a general ledger transfer. The constructor fixes
 * which sides, debtor or creditor, may be included; each added document is checked for duplicates,
 * classified by its Boid, and refused if its side is excluded or it belongs to neither.
 */
using System;
using System.Collections.Generic;

using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Transfer
{
    public class GeneralLedgerTransferParameters
    {
        /// <summary>
        /// Kept in insertion order; Contains scans the whole list on every add.
        /// </summary>
        private List<ItemUniqueId> documentIds;
        
        public DateTime TransferDate { get; }
        
        public bool IncludesDebtorDocuments { get; }

        public bool IncludesCreditorDocuments { get; }
        
        public IEnumerable<ItemUniqueId> DocumentIds { get { return this.documentIds; } }      

        public GeneralLedgerTransferParameters(DateTime transferDate, bool includeDebtorDocuments, bool includeCreditorDocuments)
        {
            // With both sides excluded no document could ever be added, so construction fails.
            if (!includeDebtorDocuments && !includeCreditorDocuments)
            {
                throw new ArgumentException("General ledger transfer should include at least one type of documents");
            }
            
            this.IncludesDebtorDocuments = includeDebtorDocuments;
            this.IncludesCreditorDocuments = includeCreditorDocuments;
            this.TransferDate = transferDate;
            this.documentIds = new List<ItemUniqueId>();
        }

        public void AddDocument(ItemUniqueId uniqueId)
        {
            if (this.documentIds.Contains(uniqueId))
            {
                throw new ArgumentException(string.Format("Duplicated document id {0}", uniqueId));
            }

            // Debtor membership is tested first, so a Boid in both groups is treated as debtor and
            // needs IncludesDebtorDocuments.
            if (IsDebtorDocument(uniqueId.Boid))
            {
                if(!this.IncludesDebtorDocuments)
                {
                    throw new ArgumentException("Debtor documents cannot be included in the transfer");
                }
            } 
            else if (IsCreditorDocument(uniqueId.Boid))
            {
                if(!this.IncludesCreditorDocuments)
                {
                    throw new ArgumentException("Creditor documents cannot be included in the transfer");
                }
            } 
            else
            {
                throw new ArgumentException(string.Format("Document with boid {0} cannot be transferred", uniqueId.Boid));
            }

            this.documentIds.Add(uniqueId);
        }

        public void AddDocuments(IEnumerable<ItemUniqueId> uniqueIds)
        {
            // Stops at the first refused id; those added before it stay in the list, so a batch is
            // not all-or-nothing.
            foreach (var item in uniqueIds)
            {
                AddDocument(item);
            }
        }
        
        private bool IsDebtorDocument(long boid)
        {
            return Constants.Finance.Groups.DebtorDocumentsForGeneralLedgerTransfer.IsMember(boid);           
        }

        /// <summary>
        /// Expense reports count as creditor documents alongside the members of the creditor
        /// transfer group.
        /// </summary>
        private bool IsCreditorDocument(long boid)
        {
            return Constants.Finance.Groups.CreditorDocumentsForGeneralLedgerTransfer.IsMember(boid) ||
                Constants.CustomerServices.Objects.ExpenseReport.Id == boid;
        }
    }
}
