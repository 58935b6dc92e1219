using System;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// A flaggin exception that indicates that a some sort of limit has been exceeded
    /// </summary>
    public class LimitExceededException : Exception
    {
        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="message">The message.</param>
        public LimitExceededException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="innerException">The inner exception.</param>
        public LimitExceededException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
