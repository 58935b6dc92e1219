/*
 * Document id, currency and amount due are read-only; only PaymentOrderId can be set.
 */
namespace Nortavex.Business.Finance.Processing.Structures
{
    public interface IPaymentOrderItemDocument
    {
        long DocumentId { get; }
        long CurrencyId { get; }
        decimal AmountDue { get; }
        long PaymentOrderId { get; set; }
    }
}
