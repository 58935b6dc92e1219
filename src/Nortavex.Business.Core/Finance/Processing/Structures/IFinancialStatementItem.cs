/*
 * A statement item: its own and its statement's unique id, its status and bank account, all
 * read-only.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public interface IFinancialStatementItem
    {
        ItemUniqueId UniqueId { get; }
        ItemUniqueId FinancialStatementUniqueId { get; }
        FinancialStatementItemStatus Status { get; }
        BankAccount BankAccount { get; }
    }
}
