using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// The payments of one message draw on more than one debtor bank account.
    /// </summary>
    public class DebtorBankAccountException : Exception
    {
        public DebtorBankAccountException(string message) : base(message)
        {
        }
    }
}
