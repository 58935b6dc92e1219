using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// The payments of one message use more than one currency.
    /// </summary>
    public class CurrencyException : Exception
    {
        public CurrencyException(string message) : base(message)
        {
        }
    }
}
