// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
namespace Windows.Security.Credentials
{
    /// <summary>
    /// The outcome of creating or opening a key: the key on success, else null.
    /// </summary>
    public sealed class KeyCredentialRetrievalResult
    {
        internal KeyCredentialRetrievalResult(KeyCredentialStatus status, KeyCredential credential)
        {
            this.Status = status;
            this.Credential = credential;
        }

        public KeyCredential Credential { get; }

        public KeyCredentialStatus Status { get; }
    }
}
