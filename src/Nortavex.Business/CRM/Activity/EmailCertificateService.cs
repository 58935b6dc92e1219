/*
 * Stores X.509 certificates as EmailCertificate business items under a trimmed, lower-cased email
 * address, then activates, retires, looks up and verifies them. Creation runs through
 * CreateCertificateToDbScript. If a row with the same thumbprint exists, that row is reused.
 * Otherwise the email's active rows are marked deleted and a new item is saved into the same
 * DBScript, so both steps commit together. Reads go either through the portal cache or through
 * direct SQL queries whose rows ParseMetadata maps to EmailCertificateMetadata. Every item opened
 * or created with the portal is closed in a finally block, even when saving throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Activities;

namespace Nortavex.Business.CRM.Activity
{
    public class EmailCertificateService : IEmailCertificateService
    {
        /// <summary>
        /// Column list spliced into the SELECT in GetCertificateMetadataById. It leaves out the
        /// certificate and chain blobs, so that query returns metadata only.
        /// </summary>
        private const string MetaInformationPropertyNames =
            @"EmailCertificate_Email, EmailCertificate_SubjectEmail, EmailCertificate_ValidFrom, EmailCertificate_ValidUntil
,EmailCertificate_IssuerName, EmailCertificate_Deleted, EmailCertificate_Active";

        /// <summary>
        /// Used for cache lookups, SQL queries, and opening, creating and saving typed items.
        /// </summary>
        private readonly Portal portal;

        public EmailCertificateService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Returns false for null or empty input without querying. Otherwise it is true when the
        /// cache lookup returns at least one ID.
        /// </summary>
        public bool ActiveCertificateExists(string email)
        {
            if (string.IsNullOrEmpty(email))
            {
                return false;
            }

            return portal
                .Cache
                .LookupItemIDs(
                    Objects.EmailCertificate.Guid,
                    email.Trim().ToLowerInvariant(),
                    "[{EmailCertificate_Email}]",
                    null,
                    true)
                .Any();
        }

        /// <summary>
        /// Saves immediately through the item's own SaveAndClose rather than a DBScript.
        /// CloseItemIfOpen in finally releases the item if activation or saving throws.
        /// </summary>
        public void ActivateCertificate(long emailCertificateId)
        {
            var row =
                this.portal.OpenTypedItem<EmailCertificate>(
                    emailCertificateId,
                    Objects.EmailCertificate.Id);

            try
            {
                row.ActivateCertificate();
                row.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(row);
            }
        }

        public void CreateCertificate(
            string email,
            X509Certificate2 certificate,
            X509Certificate2Collection trustChain,
            bool activate)
        {
            // Gives the script-based method its own transactional script. Nothing reaches the
            // database until Execute, so an exception before it writes nothing.
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                this.CreateCertificateToDbScript(dbs, email, certificate, trustChain, activate);
                dbs.Execute();
            }
        }

        public void CreateCertificateToDbScript(
            DBScript dbs,
            string email,
            X509Certificate2 certificate,
            X509Certificate2Collection trustChain,
            bool activate)
        {
            // Normalising here keeps stored addresses consistent with the lookups in
            // ActiveCertificateExists and GetCertificateMetadataByEmail.
            email = email.Trim().ToLowerInvariant();
            // Deduplicates by thumbprint, so the same certificate is never stored twice.
            // SingleOrDefault throws if more than one row already shares the thumbprint.
            var existingCertificate = this.GetCertificateMetadataByThumbprint(certificate.Thumbprint);
            if (existingCertificate != null)
            {
                // Activate, save and return existing certificate matches requirements
                if (activate)
                {
                    // The existing row is reused whatever email was passed. Activation is only
                    // queued in the caller's script, not saved directly.
                    var row = this.portal.OpenTypedItem<EmailCertificate>(existingCertificate.Id, 
                        Objects.EmailCertificate.Id);
                    try
                    {
                        row.ActivateCertificate();
                        row.SaveAndCloseToDBScript(dbs, false);
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(row);
                    }
                }

                // Returning here skips both the deletion of older certificates and the creation of
                // a new item, even when activate is false.
                return;
            }

            // Remove old email certificates
            DeleteCertificatesToDbScript(dbs, email);
            // Old active rows are marked deleted before the new item is queued, in the same
            // script. Example: one active and one inactive row exist for the email; only the
            // active one is marked deleted, then the new row is added.
            var emailCertificate = CreateEmailCertificateItem(email, certificate, trustChain);
            try
            {
                // Ensure that only one item is marked as active
                if (activate)
                {
                    emailCertificate.ActivateCertificate();
                }

                emailCertificate.SaveAndCloseToDBScript(dbs, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(emailCertificate);
            }
        }

        public void DeleteCertificate(long emailCertificateId)
        {
            var row =
                this.portal.OpenTypedItem<EmailCertificate>(
                    emailCertificateId,
                    Objects.EmailCertificate.Id);

            try
            {
                row.MarkCertificateAsDeleted();
                row.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(row);
            }
        }

        /// <summary>
        /// Only rows whose Active flag is set are marked deleted. Inactive rows for the email are
        /// left untouched. GetCertificateMetadataByEmail throws on a null or empty email, so this
        /// method does too.
        /// </summary>
        public void DeleteCertificatesToDbScript(DBScript dbs, string email)
        {
            var certificates = this.GetCertificateMetadataByEmail(email);
            // The IDs are materialised first, so the query has finished before any item is opened.
            var activeCertificatesToBeDeletedIds = certificates
                .Where(x => x.Active)
                .Select(x => x.Id)
                .ToList();

            foreach (var emailCertificateId in activeCertificatesToBeDeletedIds)
            {
                var row = this.portal.OpenTypedItem<EmailCertificate>(
                    emailCertificateId,
                    Objects.EmailCertificate.Id);

                try
                {
                    row.MarkCertificateAsDeleted();
                    // Written into the passed script, so these deletions commit or roll back
                    // with the rest of the transaction.
                    row.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(row);
                }
            }
        }

        /// <summary>
        /// Returns the single active certificate for the email. It throws when there are none, when
        /// there is more than one, or when the stored blob is empty. The returned certificate is
        /// created here and not disposed by this method.
        /// </summary>
        public X509Certificate2 GetEncryptionCertificateByEmail(string email)
        {
            if (string.IsNullOrEmpty(email))
            {
                throw new ArgumentNullException(nameof(email));
            }

            var sqlCommand = 
$@"SELECT EmailCertificate_Certificate
FROM terpEmailCertificates
WHERE EmailCertificate_Email LIKE {BW2GlobalModule.CDBStr(email)}
AND EmailCertificate_Active = 1";
            
            var certificateRows = this.portal.GetTableNoCacheUpdate(sqlCommand).GetTableRows().ToList();
            // More than one active row is rejected with the count in the message, before Single
            // below would throw a less descriptive error.
            if (certificateRows.Count > 1)
            {
                throw new InvalidOperationException($"[{certificateRows.Count}] active certificates found for email [{email}]");
            }

            // With zero rows, Single throws InvalidOperationException, so a missing certificate
            // surfaces as an exception rather than null.
            var certificateRaw = certificateRows.Single().AsBinary("EmailCertificate_Certificate");
            if (certificateRaw == null || certificateRaw.Length == 0)
            {
                throw new InvalidOperationException("Email certificate for email [" + email + "] has not certificate data");
            }

            var certificate = new X509Certificate2(certificateRaw);
            return certificate;
        }

        /// <summary>
        /// Returns an empty list when nothing matches. The email is normalised exactly as on
        /// storage.
        /// </summary>
        public IReadOnlyList<EmailCertificateMetadata> GetCertificateMetadataByEmail(string email)
        {
            if (string.IsNullOrEmpty(email))
            {
                throw new ArgumentNullException(nameof(email));
            }

            email = email.Trim().ToLowerInvariant();
            var sqlCommand =
$@"SELECT EmailCertificate_ID, EmailCertificate_Certificate, EmailCertificate_Email, EmailCertificate_SubjectEmail, EmailCertificate_ValidFrom, EmailCertificate_ValidUntil
,EmailCertificate_IssuerName, EmailCertificate_Deleted, EmailCertificate_Active
FROM terpEmailCertificates
WHERE EmailCertificate_Email LIKE {BW2GlobalModule.CDBStr(email)}";
            
            return this.portal
                .GetTableNoCacheUpdate(sqlCommand)
                .GetTableRows()
                .Select(r => ParseMetadata(r))
                .ToList();
        }

        /// <summary>
        /// Rebuilds the chain from the stored certificate and its serialized trust chain. It
        /// returns Fail with the chain status texts, or Success when Build succeeds. An ID of zero
        /// is rejected, and a missing row makes Single throw.
        /// </summary>
        public CertificateVerificationResult VerifyCertificateById(long emailCertificateId)
        {
            if (emailCertificateId == 0)
            {
                throw new ArgumentException(nameof(emailCertificateId));
            }

            var sqlCommand =
$@"SELECT EmailCertificate_Certificate, EmailCertificate_CertificateChain
FROM terpEmailCertificates
WHERE EmailCertificate_ID = {emailCertificateId}";
            
            var certificateRow = this.portal.GetTableNoCacheUpdate(sqlCommand).GetTableRows().Single();
            var certificateRaw = certificateRow.AsBinary("EmailCertificate_Certificate");
            if (certificateRaw == null || certificateRaw.Length == 0)
            {
                throw new InvalidOperationException($"Email certificate [{emailCertificateId}] has not certificate data");
            }
            
            var certificate = new X509Certificate2(certificateRaw);
            var sendertrustChain = new X509Certificate2Collection();
            try
            {
                var sendertrustChainRaw = certificateRow.AsBinary("EmailCertificate_CertificateChain");
                if (sendertrustChainRaw != null && sendertrustChainRaw.Length != 0)
                {
                    // The chain column holds the SerializedStore export written by
                    // CreateEmailCertificateItem. A null or empty value leaves the collection
                    // empty.
                    sendertrustChain.Import(sendertrustChainRaw);
                }
                
                var chain = new X509Chain();
                // Online revocation makes Build contact revocation endpoints. Unreachable
                // endpoints can therefore fail the chain even when the certificate itself is fine.
                chain.ChainPolicy.RevocationMode = X509RevocationMode.Online;
                // ExtraStore lets the chain builder use intermediates stored with the certificate
                // that are absent from the machine's stores.
                chain.ChainPolicy.ExtraStore.AddRange(sendertrustChain);
            
                if (!chain.Build(certificate))
                {
                    if (chain?.ChainStatus != null)
                    {
                        // Each status entry's text is trimmed and returned so callers can show why
                        // verification failed.
                        return CertificateVerificationResult.Fail(
                            chain.ChainStatus.Select(x => x.StatusInformation.Trim()).ToArray());
                    }
                
                    return CertificateVerificationResult.Fail();
                }
            }
            finally
            {
                // Runs on the Fail returns as well, so the loaded certificates are disposed on
                // every exit path.
                certificate.Dispose();
                foreach (var additionalCertificate in sendertrustChain)
                {
                    additionalCertificate.Dispose();
                }
            }
            
            return CertificateVerificationResult.Success();
        }

        /// <summary>
        /// Gets certificate metadata by certificate id. Certificate Raw contents will be empty for that data.
        /// </summary>
        public EmailCertificateMetadata GetCertificateMetadataById(long emailCertificateId)
        {
            // Returns null when no row has this ID.
            if (emailCertificateId == 0)
            {
                throw new ArgumentException(nameof(emailCertificateId));
            }

            var sqlCommand =
$@"SELECT EmailCertificate_ID, {MetaInformationPropertyNames}
FROM terpEmailCertificates
WHERE EmailCertificate_ID = {emailCertificateId}";
            
            return this.portal
                .GetTableNoCacheUpdate(sqlCommand)
                .GetTableRows()
                .Select((r) => this.ParseMetadata(r))
                .SingleOrDefault();
        }

        /// <summary>
        /// Gets certificate metadata by certificate thumbprint. Certificate Raw contents will be empty for that data.
        /// </summary>
        public EmailCertificateMetadata GetCertificateMetadataByThumbprint(string thumbprint)
        {
            // Returns null when no row matches. SingleOrDefault throws if several rows share the
            // thumbprint.
            if (string.IsNullOrEmpty(thumbprint))
            {
                throw new ArgumentException(nameof(thumbprint));
            }

            var sqlCommand =
$@"SELECT EmailCertificate_ID, EmailCertificate_Email, EmailCertificate_SubjectEmail, EmailCertificate_ValidFrom, EmailCertificate_ValidUntil
,EmailCertificate_IssuerName, EmailCertificate_Deleted, EmailCertificate_Active
FROM terpEmailCertificates
WHERE EmailCertificate_Thumbprint LIKE {BW2GlobalModule.CDBStr(thumbprint)}";
            
            return this.portal
                .GetTableNoCacheUpdate(sqlCommand)
                .GetTableRows()
                .Select((r) => this.ParseMetadata(r))
                .SingleOrDefault();
        }

        /// <summary>
        /// Every query that uses this mapper must select the ID, email, subject email, validity
        /// dates, issuer and active columns. A missing column would fail in the As* reads.
        /// </summary>
        private EmailCertificateMetadata ParseMetadata(ITableRow r)
        {
            return new EmailCertificateMetadata
            {
                Id = r.AsInt64("EmailCertificate_ID"),
                EmailAddress = r.AsString("EmailCertificate_Email"),
                ValidFrom = r.AsDateTime("EmailCertificate_ValidFrom"),
                ValidUntil = r.AsDateTime("EmailCertificate_ValidUntil"),
                IssuedBy = r.AsString("EmailCertificate_IssuerName"),
                Active = r.AsBoolean("EmailCertificate_Active"),
                SubjectEmail = r.AsString("EmailCertificate_SubjectEmail")
            };
        }

        private EmailCertificate CreateEmailCertificateItem(
            string email,
            X509Certificate2 certificate,
            X509Certificate2Collection trustChain)
        {
            // The true argument asks for the issuer's simple name, and false asks for the
            // subject's. The issuer value falls back to the full Issuer string below when this is
            // null.
            var issuerName = certificate.GetNameInfo(X509NameType.SimpleName, true);
            var commonName = certificate.GetNameInfo(X509NameType.SimpleName, false);
            
            string organisation = null;
            // Captures the text after "O=" up to the next ", ". For example, "CN=Mail User,
            // O=Example Ltd, C=DE" gives "Example Ltd". If O is the last component, there is no
            // trailing ", ", so organisation stays null.
            var organisationMatch = Regex.Match(certificate.Subject, @"O\s?=(.*?),\s");
            if (organisationMatch.Success && organisationMatch.Groups.Count > 1)
            {
                organisation = organisationMatch.Groups[1].ToString();
            }
            
            var emailCertificate = this.portal.CreateTypedItem<EmailCertificate>(Objects.EmailCertificate.Guid, false);
            emailCertificate.Properties["EmailCertificate_Email"].Value = email;
            emailCertificate.Properties["EmailCertificate_SubjectEmail"].Value = certificate.GetNameInfo(X509NameType.EmailName, false);
            emailCertificate.Properties["EmailCertificate_Thumbprint"].Value = certificate.Thumbprint;
            emailCertificate.Properties["EmailCertificate_ValidUntil"].Value = certificate.NotAfter;
            emailCertificate.Properties["EmailCertificate_ValidFrom"].Value = certificate.NotBefore;
            emailCertificate.Properties["EmailCertificate_IssuerName"].Value = issuerName ?? certificate.Issuer;
            emailCertificate.Properties["EmailCertificate_CommonName"].Value = commonName;
            emailCertificate.Properties["EmailCertificate_Organization"].Value = organisation;
            // Cert export writes the public certificate only, without any private key, which is
            // what VerifyCertificateById later loads.
            emailCertificate.Properties["EmailCertificate_Certificate"].Value = certificate.Export(X509ContentType.Cert);
            // Null when no trust chain is given. VerifyCertificateById then builds the chain
            // without extra certificates.
            emailCertificate.Properties["EmailCertificate_CertificateChain"].Value = trustChain?.Export(X509ContentType.SerializedStore);

            return emailCertificate;
        }
    }
}
