namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// Name, postal address and bank account of one party of a credit transfer; DebtorInfo and
    /// CreditorInfo add the details of their own side.
    /// </summary>
    public class AccountInfo
    {
        public string FirstName { get; set; }

        public string LastName { get; set; }

        public string Street { get; set; }

        public string BuildingNumber { get; set; }

        public string PostalCode { get; set; }

        public string City { get; set; }

        /// <summary>
        /// Two-letter ISO country code.
        /// </summary>
        public string Country { get; set; }

        public string Iban { get; set; }

        /// <summary>
        /// Plain account number, used where no IBAN is given (SWIFT payments).
        /// </summary>
        public string BankAccountNumber { get; set; }

        public string Bic { get; set; }

        public string ClearingNumber { get; set; }
    }
}
