/*
 * Declares async reading of stored texts for a debit-credit account pair or for one account, and
 * async saving with a bool result. It also declares a synchronous check for whether a text exists.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Business.Finance
{
    public interface IFinancialDocumentTextService
    {
        Task<IEnumerable<string>> GetTextsAsync(long debitFinancialAccountId, long creditFinancialAccountId);
        Task<IEnumerable<string>> GetTextsAsync(long financialAccountId);
        Task<bool> SaveTextAsync(string text, long debitFinancialAccountId, long creditFinancialAccountId);
        bool TextExists(string text, long debitFinancialAccountId, long creditFinancialAccountId);
    }
}
