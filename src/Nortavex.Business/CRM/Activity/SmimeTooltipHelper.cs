/*
 * Builds the localized, multi-line tooltip text for an e-mail's signature from one shared
 * template, fills each placeholder and translates the result. Each placeholder gets either a
 * translation key or a plain string. Three overloads cover growing amounts of known data: only a
 * signed flag, certificate metadata, or metadata plus a DigitalSignatureStatus flags value. The
 * two richer overloads fall back to the flag-only one when the metadata is null. The validity line
 * is a nested message built by GetCertificateValidityText. Fallback text passed as a plain string
 * goes through the portal's caption lookup first.
 */
using System;
using OblaTec.BW2Browser;
using Nortavex.Business.CRM.Email;

namespace Nortavex.Business.CRM.Activity
{
    /// <summary>
    /// Builds localized tooltip text describing an e-mail's signature state.
    /// </summary>
    internal class SmimeTooltipHelper
    {
        /// <summary>
        /// Used only to look up current captions for values passed with SetString, which are
        /// inserted as given.
        /// </summary>
        private readonly Portal portal;

        public SmimeTooltipHelper(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Used when no certificate data is known; a signed mail is reported as not trusted, an
        /// unsigned one as not applicable.
        /// </summary>
        public string GetSignatureTooltipText(bool signed, string senderEmail)
        {
            var template = GetSignatureTooltipTemplate();
            // The sender address is inserted as given and is not translated.
            template.SetString("sentFrom", senderEmail);
            template.SetTranslation("signatureState", signed ? "Signed" : "NotSigned");
            // Example: signed true gives "No" for trusted, signed false gives "NotAvailable";
            // every certificate line stays "NotAvailable" either way.
            template.SetTranslation("certTrusted", signed ? "No" : "NotAvailable");
            template.SetTranslation("signedBy", "NotAvailable");
            template.SetTranslation("certIssuedBy", "NotAvailable");
            template.SetTranslation("certValidity", "NotAvailable");
            template.SetTranslation("certTampered", "NotAvailable");
            template.SetTranslation("certExpired", "NotAvailable");
            template.SetTranslation("certSignerMatches", "NotAvailable");
            template.SetTranslation("certRevoked", "NotAvailable");
            return LocalizableMessageTranslator.Translate(template);
        }

        /// <summary>
        /// Certificate known but no signature status: tampering, revocation and trust are reported
        /// as not available; expiry uses IsValidNow.
        /// </summary>
        public string GetSignatureTooltipText(
            EmailCertificateMetadata certificateMetadata, 
            string senderEmail)
        {
            if (certificateMetadata == null)
            {
                // Without a certificate this variant reports the mail as unsigned.
                return this.GetSignatureTooltipText(false, senderEmail);
            }

            var template = GetSignatureTooltipTemplate();
            template.SetTranslation("signatureState", "Signed");
            template.SetString("sentFrom", senderEmail);
            // SetString inserts text as given, so the missing-value fallback is translated here
            // and not passed as a key.
            template.SetString("signedBy", certificateMetadata.SubjectEmail ?? GetCaptionByKey("NotAvailable"));
            template.SetString("certIssuedBy", certificateMetadata.IssuedBy ?? GetCaptionByKey("NotAvailable"));
            template.SetLocalizableMessage("certValidity", 
                GetCertificateValidityText(certificateMetadata?.ValidFrom, certificateMetadata?.ValidUntil));
            template.SetTranslation("certTampered", "NotAvailable");
            // Expiry comes from the metadata's IsValidNow, not from any signature check.
            template.SetTranslation("certExpired", certificateMetadata.IsValidNow ? "No" : "Yes");
            template.SetTranslation("certSignerMatches", 
                string.Equals(certificateMetadata.SubjectEmail, senderEmail, StringComparison.InvariantCultureIgnoreCase) ? "Yes" : "No");
            template.SetTranslation("certRevoked", "NotAvailable");
            template.SetTranslation("certTrusted", "NotAvailable");
            return LocalizableMessageTranslator.Translate(template);
        }
        
        /// <summary>
        /// Status flags drive each line; SignerMismatch and InvalidCertificate are inverted so
        /// absence reads as "Yes".
        /// </summary>
        public string GetSignatureTooltipText(
            EmailCertificateMetadata certificateMetadata,
            DigitalSignatureStatus signatureStatus,
            string senderEmail)
        {
            if (certificateMetadata == null)
            {
                // Without a certificate but with a status the mail is still reported as signed.
                return this.GetSignatureTooltipText(true, senderEmail);
            }

            var template = GetSignatureTooltipTemplate();
            // Set as an already-translated caption, unlike the other overloads, which pass the
            // key.
            template.SetString("signatureState", GetCaptionByKey("Signed"));
            template.SetString("sentFrom", senderEmail);
            template.SetString("signedBy", certificateMetadata.SubjectEmail ?? GetCaptionByKey("NotAvailable"));
            template.SetString("certIssuedBy", certificateMetadata.IssuedBy ?? GetCaptionByKey("NotAvailable"));
            template.SetLocalizableMessage("certValidity",
                GetCertificateValidityText(certificateMetadata?.ValidFrom, certificateMetadata?.ValidUntil));
            // Each line tests one flag; for example, a status with MessageTampered and
            // CertificateRevoked set gives "Yes" for tampered and revoked, "No" for expired, and
            // "Yes" for signer match and trusted.
            template.SetTranslation("certTampered", signatureStatus.HasFlag(DigitalSignatureStatus.MessageTampered) ? "Yes" : "No");
            template.SetTranslation("certExpired", signatureStatus.HasFlag(DigitalSignatureStatus.SignatureExpired) ? "Yes" : "No");
            template.SetTranslation("certSignerMatches", !signatureStatus.HasFlag(DigitalSignatureStatus.SignerAndSenderDoNotMatch) ? "Yes" : "No");
            template.SetTranslation("certRevoked", signatureStatus.HasFlag(DigitalSignatureStatus.CertificateRevoked) ? "Yes" : "No");
            template.SetTranslation("certTrusted", !signatureStatus.HasFlag(DigitalSignatureStatus.Untrusted) ? "Yes" : "No");
            return LocalizableMessageTranslator.Translate(template);
        }

        /// <summary>
        /// Returns a message, not a string, so the validity line is translated together with the
        /// outer template through SetLocalizableMessage.
        /// </summary>
        private LocalizableMessage GetCertificateValidityText(DateTime? validFrom, DateTime? validTo)
        {
            // Both dates are required; one missing shows "NotAvailable" for the whole validity
            // line.
            if (!validFrom.HasValue || !validTo.HasValue)
            {
                return new LocalizableMessage("NotAvailable");
            }
            // Both dates are shown day first, separated by dots, as the dd.MM.yyyy format gives;
            // the time of day is dropped.
            var message = new LocalizableMessage("CertificateValidity", "From [{validFrom:dd.MM.yyyy}] until [{validTo:dd.MM.yyyy}]");
            message.SetDateTime("validFrom", validFrom.Value);
            message.SetDateTime("validTo", validTo.Value);
            return message;
        }
        
        /// <summary>
        /// Each [{name}] placeholder matches a key the overloads set. A new message is made on
        /// every call, so values never carry over between tooltips.
        /// </summary>
        private LocalizableMessage GetSignatureTooltipTemplate()
        {
            const string template =
@"This email is [{signatureState}]
Sent from: [{sentFrom}]
Signed by: [{signedBy}]
Issued by: [{certIssuedBy}]
Validity: [{certValidity}]
Signature tampered: [{certTampered}]
Signature expired: [{certExpired}]
Signer matches sender: [{certSignerMatches}]
Certificate revoked: [{certRevoked}]
Certificate trusted: [{certTrusted}]";
            return new LocalizableMessage("SignatureTooltipTemplate", template);
        }

        /// <summary>
        /// Returns the caption for the key in the current language; the overloads use it for
        /// "NotAvailable" and "Signed".
        /// </summary>
        private string GetCaptionByKey(string key)
        {
            return this.portal.Translation.GetFieldCurrentCaption(key, null);
        }
    }
}
