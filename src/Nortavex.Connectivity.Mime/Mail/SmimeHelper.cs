/*
 * Applies S/MIME to MailBee messages: Sign and Encrypt prepare outgoing mail, and DecryptAndVerify
 * handles incoming mail, returning a DecryptionResult with the possibly replaced message and two
 * statuses. Certificates come from two services resolved lazily through ContainerFactory: one
 * holds per-account certificates for signing and decryption, the other finds certificates by
 * address or thumbprint for recipients and signers. For incoming mail, decryption runs before
 * verification, and each step returns the message unchanged when it does not apply. Verification
 * catches its failures and records them as status flags instead of throwing.
 */
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Email;
using Nortavex.Diagnostics.Extensions;
using System;
using System.Linq;
using MailBee;
using MailBee.Mime;
using MailBee.Security;
using System.Security.Cryptography.X509Certificates;

namespace Nortavex.Connectivity.Mime.Mail
{
    /// <summary>
    /// Result of DecryptAndVerify. The single-argument constructor describes a message that was
    /// neither decrypted nor signed, and CertificateData is settable so it can be attached after
    /// construction.
    /// </summary>
    internal class DecryptionResult
    {
        public DecryptionResult(MailMessage message)
            : this(message, EmailDecryptionStatus.None, DigitalSignatureStatus.None)
        {
        }

        public DecryptionResult(MailMessage message, EmailDecryptionStatus decryptionStatus,
            DigitalSignatureStatus signatureStatus)
        {
            this.DecryptionStatus = decryptionStatus;
            this.SignatureStatus = signatureStatus;
            this.Message = message;
        }

        public MailMessage Message { get; }

        public EmailDecryptionStatus DecryptionStatus { get; }

        public DigitalSignatureStatus SignatureStatus { get; }

        public EmailCertificateMetadata CertificateData { get; set; }
    }

    internal class SmimeHelper
    {
        private static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Connectivity.Mime");
        /// <summary>
        /// Verification skips the CA, revocation, validity-period and trust checks, so a signature
        /// made with a self-signed or expired certificate can still verify; trust is then decided
        /// in Verify from the portal's certificate metadata.
        /// </summary>
        private static readonly MessageVerificationFlags messageVerificationFlags =
            MessageVerificationFlags.IgnoreCertificateAuthority
            | MessageVerificationFlags.IgnoreRevocation
            | MessageVerificationFlags.IgnoreTimeValidity
            | MessageVerificationFlags.IgnoreNoTrust;

        private readonly OblaTec.BW2Browser.Portal portal;
        /// <summary>
        /// Lazy defers resolving the services until a method first needs them, so handling
        /// unsigned, unencrypted mail never resolves them.
        /// </summary>
        private readonly Lazy<IEmailCertificateService> certificateService;
        private readonly Lazy<IEmailAccountCertificateService> emailAccountCertificateService;
        internal SmimeHelper(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
            this.certificateService = new Lazy<IEmailCertificateService>(() => ContainerFactory.GetItem<IEmailCertificateService>());
            this.emailAccountCertificateService = new Lazy<IEmailAccountCertificateService>(() => ContainerFactory.GetItem<IEmailAccountCertificateService>());
        }
        public MailMessage Sign(MailMessage message, long? senderEmailAccountId)
        {
            // Without a sender account the message goes out unsigned; with one, a missing
            // certificate throws instead of returning the message unsigned.
            if (!senderEmailAccountId.HasValue)
            {
                return message;
            }

            var certificateWithChain = this.emailAccountCertificateService.Value.GetCertificateWithTrustChain(senderEmailAccountId.Value);
            if (certificateWithChain == null)
            {
                throw new InvalidOperationException($"Email {message?.Subject} should be signed but email account {senderEmailAccountId} has no certificate");
            }

            var smime = new Smime();
            try
            {
                // The hash algorithm is chosen by OID; if MailBee cannot create it, the exception
                // is swallowed and the Smime default stays in effect.
                smime.HashAlgorithm = Algorithm.CreateInstanceByOid("2.16.840.1.101.3.4.2.1");
            }
            catch (Exception)
            {
            }

            var certificates = new CertificateCollection();
            // The trust-chain certificates are passed together with the signing certificate as the
            // extra certificates for the signature.
            foreach (var trusted in certificateWithChain.TrustedChainCertificates)
            {
                certificates.Add(new Certificate(trusted));
            }
            return smime.Sign(message, new Certificate(certificateWithChain.Certificate), certificates);
        }

        public MailMessage Encrypt(MailMessage message)
        {
            var smime = new Smime();

            var recipients = new X509Certificate2Collection();
            try
            {
                // Every To, Cc and Bcc address needs a certificate from the certificate service.
                // The first address without one throws, so the message is never encrypted for only
                // some of its recipients.
                foreach (var recipientCollection in new[] { message.To, message.Cc, message.Bcc })
                {
                    foreach (var recipient in recipientCollection.Cast<EmailAddress>())
                    {
                        var recipientCertificate = this.certificateService.Value.GetEncryptionCertificateByEmail(recipient.Email);

                        if (recipientCertificate == null)
                        {
                            throw new InvalidOperationException("Public certificate for email [" + recipient.Email + "] does not exist or is inactive");
                        }

                        recipients.Add(recipientCertificate);
                    }
                }

                message = smime.Encrypt(message, CertificateCollection.FromX509Certificate2Collection(recipients));
            }
            finally
            {
                // Runs both on success and after the missing-certificate throw, disposing every
                // certificate collected so far.
                foreach (var certificate in recipients)
                {
                    certificate.Dispose();
                }
            }
            return message;
        }

        public DecryptionResult DecryptAndVerify(MailMessage message, long emailAccountId)
        {
            // Decrypt first, then verify the result, because a signed-then-encrypted message
            // exposes its signature only after decryption; each step's returned message replaces
            // the local one.
            var decryptionResult = Decrypt(message, emailAccountId);
            message = decryptionResult.message;
            var verificationResult = Verify(message);
            message = verificationResult.message;

            if (decryptionResult.DecryptionStatus != EmailDecryptionStatus.None)
            {
                // if message was decrypted, set highest sensitivity, so that it is not logged. When message is only signed, its content should be logged
                message.Sensitivity = MailSensitivity.CompanyConfidential;
            }

            // CertificateData comes only from verification and is null when the message is
            // unsigned or the metadata lookup failed.
            return new DecryptionResult(message, decryptionResult.DecryptionStatus,
                verificationResult.SignatureStatus) {CertificateData = verificationResult.CertificateData};
        }

        (MailBee.Mime.MailMessage message, EmailDecryptionStatus DecryptionStatus) Decrypt(MailMessage message, long emailAccountId)
        {
            if (!message.IsEncrypted)
            {
                return (message, EmailDecryptionStatus.None);
            }

            // The account's own address decides whether this mailbox is a recipient; an empty or
            // uncached address throws instead of returning a status.
            var emailAccountEmail = this.portal.Cache.GetItemText(emailAccountId, @"[{EmailAccount_Email}]");
            if (string.IsNullOrEmpty(emailAccountEmail))
            {
                throw new InvalidOperationException("No cache for email accounts or email account with empty email.");
            }

            // If the account is not among the recipients (compared case-insensitively), the
            // message stays encrypted and is reported as None, the same as plain mail.
            if (!message.GetAllRecipients().Cast<EmailAddress>().Any(x => emailAccountEmail.Equals(x.Email, StringComparison.InvariantCultureIgnoreCase)))
            {
                return (message, EmailDecryptionStatus.None);
            }

            var decryptionCertificate = this.emailAccountCertificateService.Value.GetCertificate(emailAccountId);

            if (decryptionCertificate == null)
            {
                // CanNotDecrypt covers both a missing account certificate and a failure inside
                // Decrypt2; in both cases the original encrypted message is returned.
                return (message, EmailDecryptionStatus.CanNotDecrypt);
            }

            var smime = new Smime();
            try
            {
                message = smime.Decrypt2(message, new X509Certificate2Collection(decryptionCertificate)).DecryptedMessage;
            }
            catch (Exception exception)
            {
                trace.Error(exception, "Failed to decrypt email.");
                return (message, EmailDecryptionStatus.CanNotDecrypt);
            }

            // Expiry changes only the status. A certificate whose NotAfter falls before today
            // still decrypts but reports DecryptedInvalidCertificate. NotAfter at any time today
            // counts as valid, since Today is midnight.
            if (decryptionCertificate.NotAfter >= DateTime.Today)
            {
                return (message, EmailDecryptionStatus.Decrypted);
            }
            else
            {
                return (message, EmailDecryptionStatus.DecryptedInvalidCertificate);
            }
        }

        (DigitalSignatureStatus SignatureStatus, MailMessage message, EmailCertificateMetadata CertificateData) Verify(MailMessage message)
        {
            if (!message.IsSigned)
            {
                return (DigitalSignatureStatus.None, message, null);
            }

            // Signed is the base flag and the problems found below are ORed onto it, so a failed
            // check reads as Signed plus Unverified.
            var signatureStatus = DigitalSignatureStatus.Signed;

            //do not check certificate validity and timestamp sice it will cause exception in some cases
            var smime = new Smime { SetSignedCmsOnVerify = true };
            X509Certificate2 signatureCertificate = null;
            EmailCertificateMetadata signatureCertificateMetadata = null;
            try
            {
                var result = smime.Verify2(message, messageVerificationFlags);
                if (result.DecryptedMessage != null)
                {
                    // В таком случае используем расшифрованное сообщение, так как в сообщении могут отсутствовать необходимые части.
                    message = result.DecryptedMessage;
                }

                signatureCertificate = result.SignatureCertificate.AsX509Certificate;
                // The numeric value of Verify2's VerificationResult is cast through short and ORed
                // into the status, merging its bits with Signed.
                signatureStatus |= (DigitalSignatureStatus)(short)result.VerificationResult;

                try
                {
                    // The signer's metadata is found by thumbprint. An unknown certificate is
                    // first stored for the From address, along with the signed CMS chain
                    // certificates if there are any, and then read back.
                    signatureCertificateMetadata =
                        this.certificateService.Value.GetCertificateMetadataByThumbprint(
                            signatureCertificate.Thumbprint);

                    if (signatureCertificateMetadata == null)
                    {
                        // В случае, если удалось проверить подпись, но сертификат отсутствовал на портале (это достаточно нормальная ситуация, сертификаты могли быть, например, удалены).
                        this.certificateService.Value.CreateCertificate(
                            message.From.Email,
                            signatureCertificate,
                            result.SignedCmsResult?.Certificates,
                            false);
                        signatureCertificateMetadata =
                            this.certificateService.Value.GetCertificateMetadataByThumbprint(signatureCertificate
                                .Thumbprint);
                    }
                }
                catch (Exception exception)
                {
                    // A failure here is only logged: the signature status computed so far is kept,
                    // and without metadata the untrusted flags below stay set.
                    trace.Error(exception, "Failed to load certificate data");
                }

                // В случае, если сертификат был активен на момент верификации, сбрасываем все ошибки подтверждения 
                if (signatureCertificateMetadata?.Active == true)
                {
                    // Убираем ошибки, связанные с недоверием сертификата.
                    signatureStatus &= ~DigitalSignatureStatus.VerificationCertificateUntrusted;
                    signatureStatus &= ~DigitalSignatureStatus.Untrusted;
                }
            }
            catch (MailBeeCertificateException smimeCertificateException)
            {
                // Некоторые проблемы с сертификатом. Они возникают вне зависимости от того, какие ошибки игнорируются. (MailBeeCertificateException в MessageVerificationFlags.IgnoreTimeValidity еще бросает).
                if (signatureCertificate != null && !signatureCertificate.Verify())
                {
                    // Проблема с сертификатом. Отмечаем как ошибку проверки подписи.
                    signatureStatus |= DigitalSignatureStatus.Unverified;
                }
                else
                {
                    // Неизвестная проблема... Такое тоже может быть. Ведь есть разница, почему MailBeeCertificateException бросается, а эксепшн отдельно бросать смысла нет. Вдруг в будущем появятся новые ошибки...
                    trace.Error(smimeCertificateException, "Failed to verify email.");
                    // Both branches add Unverified; this one also logs, and it is taken whenever
                    // no certificate was obtained before the exception.
                    signatureStatus |= DigitalSignatureStatus.Unverified;
                }
            }
            catch (Exception exception)
            {
                trace.Error(exception, "Failed to verify email.");
                // Any other failure is logged and leaves the message marked Signed plus Unverified
                // instead of reaching the caller.
                signatureStatus |= DigitalSignatureStatus.Unverified;
            }
            finally
            {
                // The certificate is disposed only after the metadata lookup and any
                // CreateCertificate call have used it, whether verification succeeded or not.
                signatureCertificate?.Dispose();
            }

            // The returned message is the one Verify2 decrypted when it produced one, otherwise
            // the input message.
            return (signatureStatus, message, signatureCertificateMetadata);
        }
    }
}
