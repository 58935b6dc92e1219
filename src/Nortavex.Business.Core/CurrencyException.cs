/*
 * An ApplicationException type that the currency code throws for currency failures.
 */
using System;

namespace Nortavex.Business
{
    public class CurrencyException : ApplicationException
    {
        public CurrencyException() { }

        public CurrencyException(string message) : base(message) { }
    }
}
