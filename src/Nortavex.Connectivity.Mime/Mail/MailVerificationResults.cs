/*
 * Bit flags for the outcome of verifying a signed mail message. Each value is a distinct power of
 * two, so several results can be combined with bitwise OR and tested one by one, and None means no
 * flag is set.
 */
using System;

namespace Nortavex.Connectivity.Mime.Mail
{
    [Flags]
    internal enum MailVerificationResults
    {
        None = 0,

        MessageTampered = 0x00000001,	// MESSAGE_TAMPERED 

        SignatureExpired = 0x00000002,	// SIGNATURE_EXPIRED 

        SignerAndSenderDoNotMatch = 0x00000004,	// SIGNER_AND_SENDER_DO_NOT_MATCH 

        CertificateRevoked = 0x00000008,	// CERTIFICATE_REVOKED 

        Untrusted = 0x00000010,	// UNTRUSTED 

        VerificationCertificateUntrusted = 0x00000020, // VERIFICATION_CERTIFICATE_UNTRUSTED 

        All = MessageTampered | SignatureExpired | SignerAndSenderDoNotMatch | CertificateRevoked | Untrusted
    }
}
