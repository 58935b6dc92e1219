using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// A value the payment file needs is missing, e.g. ("Creditor", "Iban").
    /// </summary>
    public class EmptyPropertyException : ArgumentException
    {
        public EmptyPropertyException(string objectName, string propertyName)
            : base($"{objectName}: {propertyName} must not be empty", propertyName)
        {
        }
    }
}
