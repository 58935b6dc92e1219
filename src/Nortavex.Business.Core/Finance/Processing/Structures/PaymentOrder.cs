/*
 * Immutable pairing of a payment order's unique id with its credit or debit direction, both set
 * only by the constructor.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class PaymentOrder
    {
        public ItemUniqueId Id { get; private set; }
        public CreditDebitType CreditDebitType { get; private set; }

        public PaymentOrder(ItemUniqueId id, CreditDebitType creditDebitType)
        {
            Id = id;
            CreditDebitType = creditDebitType;
        }
    }
}
