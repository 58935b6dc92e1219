using System;
using System.Collections.Generic;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    public interface IPaymentValidator
    {
        /// <summary>
        /// Every problem of the payment message; empty when it may be sent.
        /// </summary>
        IEnumerable<Exception> Validate(PaymentInfo payment);
    }
}
