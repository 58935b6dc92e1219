using System;

namespace Nortavex.Business.CRM.Email
{
    /// <summary>
    /// When adding a new status we need to check the highest status value in the database
    /// if it's less than new added status,
    /// we need to update all existing statuses in that table and all statuses in appropriate column;
    /// Status values are bitmaps, next status values after start also must consist of bitmap, 
    /// as emails can have several statuses 
    /// </summary>
    [Flags]
    public enum DigitalSignatureStatus:short
    {
        /// <summary>
        /// These are flags combined with OR; a signed message that expired is Signed |
        /// SignatureExpired = 64 + 2 = 66.
        /// </summary>
        None = 0,
        MessageTampered = 1,
        SignatureExpired = 2,
        SignerAndSenderDoNotMatch = 4,
        CertificateRevoked = 8,
        Untrusted = 16,
        VerificationCertificateUntrusted = 32,
        Signed = 64,
        /// <summary>
        /// The value 128 is left unused, so new flags must still be powers of two.
        /// </summary>
        Unverified = 256
    }
}
