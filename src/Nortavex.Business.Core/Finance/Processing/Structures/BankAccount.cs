/*
 * Plain settings record for a bank account: owning company and site, currency, linked financial
 * account, IBAN and the modes chosen for charge and booking date processing.
 */
namespace Nortavex.Business.Finance.Processing.Structures
{
    public class BankAccount
    {
        public long Id { get; set; }
        public long CompanyId { get; set; }
        public long CompanySiteId { get; set; }
        public long CurrencyId { get; set; }
        public long FinancialAccountId { get; set; }
        public ChargeProcessingMode ChargeProcessingMode { get; set; }
        public BookingDateProcessingMode BookingDateProcessingMode { get; set; }
        public string Iban { get; set; }
    }
}
