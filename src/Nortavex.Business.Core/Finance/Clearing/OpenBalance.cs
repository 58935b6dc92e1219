/*
 * Immutable amount to book, optionally with the target financial account, booking text and common
 * tax code id; the amount-only constructor leaves the account id at zero and the text and tax code
 * null.
 */
namespace Nortavex.Business.Finance.Clearing
{
    public class OpenBalance
    {
        public long BookOnFinancialAccountId { get; }
        public string BookingText { get; }
        public long? CommonTaxcodeId { get; }
        public decimal Amount { get; }

        public OpenBalance(decimal amount)
        {
            this.Amount = amount;
        }

        public OpenBalance(decimal amount, long financialAccountId, string text, long? commonTaxcodeId)
            : this(amount)
        {
            this.BookOnFinancialAccountId = financialAccountId;
            this.BookingText = text;
            this.CommonTaxcodeId = commonTaxcodeId;
        }
    }
}
