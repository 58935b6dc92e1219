using System;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Class to store information about an authorization error.
    /// </summary>
    public class AuthorizationException : Exception
    {
        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public AuthorizationException(int errorCount, int maxErrorCount, string message)
            : this(errorCount, maxErrorCount, message, null)
        {
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public AuthorizationException(int errorCount, int maxErrorCount, string message, Exception innerException) :
            base(message, innerException)
        {
            // MaxErrorCountExceeded is true once ErrorCount reaches MaxErrorCount. For example, 3
            // of 3 counts as exceeded.
            ErrorCount = errorCount;
            MaxErrorCount = maxErrorCount;
        }

        /// <summary>
        /// Gets or sets the error count.
        /// </summary>
        /// <value>The error count.</value>
        public int ErrorCount { get; private set; }

        /// <summary>
        /// Gets or sets the maximum error count.
        /// </summary>
        /// <value>The maximum error count.</value>
        public int MaxErrorCount { get; private set; }

        /// <summary>
        /// Gets a value indicating whether [max error count exceeded].
        /// </summary>
        /// <value>
        /// 	<c>true</c> if [max error count exceeded]; otherwise, <c>false</c>.
        /// </value>
        public bool MaxErrorCountExceeded => this.ErrorCount >= this.MaxErrorCount;
    }
}
