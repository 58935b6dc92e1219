/*
 * Exception that marks a mail connector failure as recoverable; it carries only an optional
 * message.
 */
using System;

namespace Nortavex.Connector.Portal
{
    public class RecoverableMailConnectorException : Exception
    {
        public RecoverableMailConnectorException()
        {
        }

        public RecoverableMailConnectorException(string message) : base(message)
        {
        }
    }
}
