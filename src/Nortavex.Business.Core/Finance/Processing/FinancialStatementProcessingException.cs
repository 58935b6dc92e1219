/*
 * Exception carrying only a message, for failures in financial statement processing.
 */
using System;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementProcessingException : Exception
    {
        public FinancialStatementProcessingException(string message) : base(message)
        {
        }
    }
}
