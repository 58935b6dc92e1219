using System;

using Nortavex.Connector.Portal;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// A exception that indicates an item is in an invalid replication sync state.
    /// </summary>
    public class InvalidItemSyncStateException : ReplicationException
    {
        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="message">The message.</param>
        public InvalidItemSyncStateException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="innerException">The inner exception.</param>
        public InvalidItemSyncStateException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
