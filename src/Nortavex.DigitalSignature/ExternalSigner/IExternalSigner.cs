using Nortavex.DocumentServer.DigitalSignature;

namespace Nortavex.DigitalSignature.ExternalSigner
{
    public interface IExternalSigner
    {
        /// <summary>
        /// Gets the signature.
        /// </summary>
        /// <param name="digest">The message digest.</param>
        byte[] GetSignature(byte[] digest);
        /// <summary>
        /// Read before the digest is computed, because PDF preparation depends on it.
        /// </summary>
        ExternalSignerData GetSignerData();
    }
}
