using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// Values the payment file takes from outside the payment data.
    /// </summary>
    public interface IPaymentGenerationDataProvider
    {
        DateTime GetCreated();

        byte GetCurrencyDecimalPlaces(string currencyCode);

        Version GetVersion();
    }
}
