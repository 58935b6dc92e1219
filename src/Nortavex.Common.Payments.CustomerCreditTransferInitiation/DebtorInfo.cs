/*
 * Extends AccountInfo with the payer's EDI identifiers, a numeric bank account id and three bank
 * address lines, holding data only.
 */
namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    public class DebtorInfo : AccountInfo
    {
        public string EdiIdentification { get; set; }

        public string BankAccountNumberEdi { get; set; }

        public long BankAccountId { get; set; }

        public string BankAddressInfoFirst { get; set; }

        public string BankAddressInfoSecond { get; set; }

        public string BankAddressInfoThird { get; set; }
    }
}
