// Stand-in for MailBee.NET (not served by any registry): S/MIME signing, encryption, decryption
// and verification of messages, handed on to MimeKit's BouncyCastle-based S/MIME context.
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using SignedCms = System.Security.Cryptography.Pkcs.SignedCms;
using System.Security.Cryptography.X509Certificates;
using MailBee.Mime;
using MimeKit;
using MimeKit.Cryptography;
using BcX509 = Org.BouncyCastle.X509.X509Certificate;

namespace MailBee.Security
{
    /// <summary>What a signature check may skip.</summary>
    [Flags]
    public enum MessageVerificationFlags
    {
        None = 0,
        IgnoreCertificateAuthority = 1,
        IgnoreRevocation = 2,
        IgnoreTimeValidity = 4,
        IgnoreNoTrust = 8
    }

    /// <summary>Problems a signature check found (flags).</summary>
    [Flags]
    public enum SmimeVerificationResult : short
    {
        None = 0,
        MessageTampered = 1,
        SignatureExpired = 2,
        SignerAndSenderDoNotMatch = 4,
        Untrusted = 16
    }

    /// <summary>A certificate problem that stops the signature check.</summary>
    public class MailBeeCertificateException : MailBeeException
    {
        public MailBeeCertificateException(string message, Exception innerException = null)
            : base(message, 0, innerException)
        {
        }
    }

    public class Certificate
    {
        public Certificate(X509Certificate2 certificate)
        {
            this.AsX509Certificate = certificate ?? throw new ArgumentNullException(nameof(certificate));
        }

        public X509Certificate2 AsX509Certificate { get; }

        internal BcX509 ToBouncyCastle() =>
            new Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(this.AsX509Certificate.RawData);
    }

    public class CertificateCollection : Collection<Certificate>
    {
        public static CertificateCollection FromX509Certificate2Collection(X509Certificate2Collection certificates)
        {
            var result = new CertificateCollection();
            foreach (var certificate in certificates) result.Add(new Certificate(certificate));
            return result;
        }
    }

    /// <summary>A digest algorithm named by its OID.</summary>
    public class Algorithm
    {
        private Algorithm(DigestAlgorithm digest)
        {
            this.Digest = digest;
        }

        internal DigestAlgorithm Digest { get; }

        public static Algorithm CreateInstanceByOid(string oid)
        {
            switch (oid)
            {
                case "1.3.14.3.2.26": return new Algorithm(DigestAlgorithm.Sha1);
                case "2.16.840.1.101.3.4.2.1": return new Algorithm(DigestAlgorithm.Sha256);
                case "2.16.840.1.101.3.4.2.2": return new Algorithm(DigestAlgorithm.Sha384);
                case "2.16.840.1.101.3.4.2.3": return new Algorithm(DigestAlgorithm.Sha512);
                default: throw new MailBeeException("Unsupported algorithm " + oid);
            }
        }
    }

    public class SmimeResult
    {
        /// <summary>The message with the decrypted or verified content as its body.</summary>
        public MailMessage DecryptedMessage { get; internal set; }

        public Certificate SignatureCertificate { get; internal set; }

        public SmimeVerificationResult VerificationResult { get; internal set; }

        /// <summary>The signature as CMS, when <see cref="Smime.SetSignedCmsOnVerify"/> is on.</summary>
        public SignedCms SignedCmsResult { get; internal set; }
    }

    public class Smime
    {
        /// <summary>The digest of signatures; null leaves MimeKit's default (SHA-256).</summary>
        public Algorithm HashAlgorithm { get; set; }

        public bool SetSignedCmsOnVerify { get; set; }

        /// <summary>A multipart/signed copy of <paramref name="message"/>, signed with
        /// <paramref name="signer"/> (which needs its private key); <paramref name="extraCertificates"/>
        /// go into the signature as its chain.</summary>
        public MailMessage Sign(MailMessage message, Certificate signer, CertificateCollection extraCertificates)
        {
            var cmsSigner = new CmsSigner(signer.AsX509Certificate);
            if (this.HashAlgorithm != null) cmsSigner.DigestAlgorithm = this.HashAlgorithm.Digest;
            if (extraCertificates != null)
                foreach (var certificate in extraCertificates) cmsSigner.CertificateChain.Add(certificate.ToBouncyCastle());
            using (var context = new TemporarySecureMimeContext())
                return message.WithBody(MultipartSigned.Create(context, cmsSigner, message.ToMime().Body));
        }

        /// <summary>An application/pkcs7-mime copy of <paramref name="message"/> encrypted for <paramref name="recipients"/>.</summary>
        public MailMessage Encrypt(MailMessage message, CertificateCollection recipients)
        {
            var cmsRecipients = new CmsRecipientCollection();
            foreach (var recipient in recipients) cmsRecipients.Add(new CmsRecipient(recipient.AsX509Certificate));
            using (var context = new TemporarySecureMimeContext())
                return message.WithBody(ApplicationPkcs7Mime.Encrypt(context, cmsRecipients, message.ToMime().Body));
        }

        /// <summary>Decrypts an encrypted message with one of <paramref name="certificates"/> (with private keys).</summary>
        public SmimeResult Decrypt2(MailMessage message, X509Certificate2Collection certificates)
        {
            if (!(message.IsEncrypted && message.LoadedBody is ApplicationPkcs7Mime encrypted))
                throw new MailBeeException("The message is not encrypted.");
            using (var context = new TemporarySecureMimeContext())
            {
                foreach (var certificate in certificates) context.Import(certificate);
                return new SmimeResult { DecryptedMessage = message.WithBody(encrypted.Decrypt(context)) };
            }
        }

        /// <summary>Checks the signature of a signed message. A changed content sets MessageTampered;
        /// unless skipped by <paramref name="flags"/>, a certificate outside its validity sets
        /// SignatureExpired and a chain to no trusted root sets Untrusted; a signer certificate
        /// with another address than the sender sets SignerAndSenderDoNotMatch.</summary>
        public SmimeResult Verify2(MailMessage message, MessageVerificationFlags flags)
        {
            var body = message.LoadedBody;
            using (var context = new TemporarySecureMimeContext())
            {
                DigitalSignatureCollection signatures;
                MimeEntity content;
                byte[] cms;
                if (body is MultipartSigned signed && signed.Count == 2 && signed[1] is MimePart signaturePart)
                {
                    content = signed[0];
                    signatures = signed.Verify(context);
                    cms = Decode(signaturePart);
                }
                else if (message.IsSigned && body is ApplicationPkcs7Mime opaque)
                {
                    signatures = opaque.Verify(context, out content);
                    cms = Decode(opaque);
                }
                else
                {
                    throw new MailBeeException("The message is not signed.");
                }

                var signature = signatures.OfType<SecureMimeDigitalSignature>().FirstOrDefault();
                if (signature?.SignerCertificate == null)
                    throw new MailBeeCertificateException("The signature names no signer certificate.");
                var signerCertificate = ((SecureMimeDigitalCertificate)signature.SignerCertificate).Certificate;

                var result = new SmimeResult
                {
                    DecryptedMessage = message.WithBody(content),
                    SignatureCertificate = new Certificate(new X509Certificate2(signerCertificate.GetEncoded())),
                };

                try
                {
                    if (!signature.Verify(true)) result.VerificationResult |= SmimeVerificationResult.MessageTampered;
                }
                catch (DigitalSignatureVerifyException)
                {
                    result.VerificationResult |= SmimeVerificationResult.MessageTampered;
                }

                if ((flags & MessageVerificationFlags.IgnoreTimeValidity) == 0)
                {
                    var at = signature.CreationDate == default ? DateTime.UtcNow : signature.CreationDate.ToUniversalTime();
                    if (at < signerCertificate.NotBefore.ToUniversalTime() || at > signerCertificate.NotAfter.ToUniversalTime())
                        result.VerificationResult |= SmimeVerificationResult.SignatureExpired;
                }

                // IgnoreRevocation is never read, because this stub makes no revocation check;
                // MailBee.NET checks the signer certificate's revocation unless that flag is set.
                if ((flags & (MessageVerificationFlags.IgnoreCertificateAuthority | MessageVerificationFlags.IgnoreNoTrust)) == 0
                    && signature.ChainException != null)
                {
                    result.VerificationResult |= SmimeVerificationResult.Untrusted;
                }

                var signerEmail = signature.SignerCertificate.Email;
                var senderEmail = message.From.Email;
                if (!string.IsNullOrEmpty(signerEmail) && !string.IsNullOrEmpty(senderEmail)
                    && !string.Equals(signerEmail, senderEmail, StringComparison.OrdinalIgnoreCase))
                {
                    result.VerificationResult |= SmimeVerificationResult.SignerAndSenderDoNotMatch;
                }

                if (this.SetSignedCmsOnVerify)
                {
                    var signedCms = new SignedCms();
                    signedCms.Decode(cms);
                    result.SignedCmsResult = signedCms;
                }
                return result;
            }
        }

        private static byte[] Decode(MimePart part)
        {
            using (var stream = new MemoryStream())
            {
                part.Content.DecodeTo(stream);
                return stream.ToArray();
            }
        }
    }
}
