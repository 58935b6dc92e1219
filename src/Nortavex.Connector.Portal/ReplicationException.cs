/*
 * Exception for replication failures; it always carries a message and can wrap the underlying
 * cause.
 */
using System;

namespace Nortavex.Connector.Portal
{
    public class ReplicationException : Exception
    {
        public ReplicationException(string message)
            : base(message)
        {
        }

        public ReplicationException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
