namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Preferred way of reporting errors on the EBICS channel
    /// </summary>
    public class EbicsException : LocalizableException
    {
        /// <summary>
        /// Whether the operation can be retried
        /// </summary>
        public bool IsRecoverable;

        /// <summary>
        /// Initializes a new instance of the <see cref="EbicsException"/> class.
        /// </summary>
        /// <param name="isRecoverable">if set to <c>true</c> [is recoverable].</param>
        /// <param name="key">The key.</param>
        /// <param name="format">The format.</param>
        public EbicsException(bool isRecoverable, string key, string format) : base(key, format)
        {
            // Callers use this flag to decide whether the same EBICS operation may be retried.
            this.IsRecoverable = isRecoverable;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="EbicsException"/> class.
        /// </summary>
        /// <param name="isRecoverable">if set to <c>true</c> [is recoverable].</param>
        /// <param name="key">The key.</param>
        public EbicsException(bool isRecoverable, string key) : base(key, null)
        {
            // No format string is supplied; the message comes from the key alone.
            this.IsRecoverable = isRecoverable;
        }
    }
}
