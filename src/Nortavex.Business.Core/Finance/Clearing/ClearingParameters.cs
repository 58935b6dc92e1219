/*
 * Gathers the inputs of one clearing run: fixed company, site, account and currency ids, an
 * optional settable clearing date, a relation GUID string generated per instance, and a list of
 * document ids that only grows.
 */
using System;
using System.Collections.Generic;

using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Finance.Clearing
{
    public class ClearingParameters
    {
        private List<ItemUniqueId> documentIds;
        public long CompanyId {get;}
        public long CompanySiteId { get; }
        public long AccountId { get;}
        public long CurrencyId { get;}
        public DateTime? ClearingDate { get; set; }
        public string ClearingRelationGuid { get; }
        public IEnumerable<ItemUniqueId> DocumentIds => this.documentIds;

        public void AddDocumentId(ItemUniqueId id)
        {
            // Equality of ItemUniqueId decides what counts as a duplicate, and a repeat throws
            // instead of being skipped, so callers must filter their own input first.
            if (this.documentIds.Contains(id))
            {
                throw new ArgumentException(string.Format("Duplicated document id {0}", id));
            }

            this.documentIds.Add(id);
        }

        public ClearingParameters(long companyId, long companySiteId, long accountId, long currencyId)
        {
            this.ClearingRelationGuid = Guid.NewGuid().ToString();
            this.documentIds = new List<ItemUniqueId>();
            this.CompanyId = companyId;
            this.CompanySiteId = companySiteId;
            this.AccountId = accountId;
            this.CurrencyId = currencyId;
        }
    }
}
