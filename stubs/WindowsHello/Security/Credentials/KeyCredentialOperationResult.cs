// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
using Windows.Storage.Streams;

namespace Windows.Security.Credentials
{
    /// <summary>
    /// The outcome of a signing request: the signature on success, else null.
    /// </summary>
    public sealed class KeyCredentialOperationResult
    {
        internal KeyCredentialOperationResult(KeyCredentialStatus status, IBuffer result)
        {
            this.Status = status;
            this.Result = result;
        }

        public IBuffer Result { get; }

        public KeyCredentialStatus Status { get; }
    }
}
