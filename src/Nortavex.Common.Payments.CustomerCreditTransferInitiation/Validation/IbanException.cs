using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// A refused IBAN. Code names the failed rule (e.g. "ErrorIbanCheckDigit"), Value is the IBAN
    /// and QRIID the institution id read from it, where the rule concerns one.
    /// </summary>
    public class IbanException : Exception
    {
        public IbanException(string code, string message, string value, int qriid = 0) : base(message)
        {
            Code = code;
            Value = value;
            QRIID = qriid;
        }

        public string Code { get; }

        public string Value { get; }

        public int QRIID { get; }
    }
}
