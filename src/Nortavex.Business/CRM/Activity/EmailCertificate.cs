/*
 * EmailCertificate exposes a stored certificate record and keeps its state in two flags, Active
 * and Deleted: the three state methods set them to (true, false), (false, false) and (false,
 * true). SaveAsFile writes the stored certificate to a user-chosen .crt file.
 * EmailCertificateMetadataService memoizes certificate metadata per id in a concurrent dictionary
 * and calls IEmailCertificateService only the first time an id is requested; entries are never
 * removed, so they live as long as the service.
 */
using System;
using System.Collections.Generic;
using System.IO;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;
using System.Security.Cryptography.X509Certificates;

namespace Nortavex.Business.CRM.Activity
{
    public class EmailCertificate : BusinessItem
    {
        public bool IsActive => Properties["EmailCertificate_Active"].ValueAsBoolean;

        public bool IsDeleted => Properties["EmailCertificate_Deleted"].ValueAsBoolean;

        public string Email => Properties["EmailCertificate_Email"].ValueAsString;

        public DateTime ValidFrom => Properties["EmailCertificate_ValidFrom"].ValueAsDateTime;

        public DateTime ValidUntil => Properties["EmailCertificate_ValidUntil"].ValueAsDateTime;

        public string IssuerName => Properties["EmailCertificate_IssuerName"].ValueAsString;

        /// <summary>
        /// Activating also clears Deleted, so this is the way back from the deleted state.
        /// </summary>
        public void ActivateCertificate()
        {
            Properties["EmailCertificate_Active"].Value = true;
            Properties["EmailCertificate_Deleted"].Value = false;
        }

        public void DeactivateCertificate()
        {
            // A deleted certificate cannot move straight to inactive; it has to be activated
            // first.
            if (IsDeleted)
            {
                throw new InvalidOperationException("Deleted certificata cannot be deactivated");
            }

            Properties["EmailCertificate_Active"].Value = false;
            Properties["EmailCertificate_Deleted"].Value = false;
        }

        /// <summary>
        /// There is no guard here, so a certificate in any state can be marked deleted.
        /// </summary>
        public void MarkCertificateAsDeleted()
        {
            Properties["EmailCertificate_Active"].Value = false;
            Properties["EmailCertificate_Deleted"].Value = true;
        }

        [CallableAction]
        public void SaveAsFile()
        {
            // The default name is the address with characters not allowed in file names replaced
            // by '_'; a null or empty result means the dialog was cancelled and nothing is
            // written.
            var outputFile = FileDialog.SaveAsDialog("Save certificate", Email.ValidateFileName('_', false) + ".crt", string.Empty, "Cert files (*.crt)|*.crt");
            if (!string.IsNullOrEmpty(outputFile))
            {
                // Export with X509ContentType.Cert writes the certificate only, without a private
                // key.
                var outputCert = new X509Certificate2(Properties["EmailCertificate_Certificate"].ValueAsBinary);
                try
                {
                    File.WriteAllBytes(outputFile, outputCert.Export(X509ContentType.Cert));
                }
                finally
                {
                    // Disposed in finally so the certificate is released even if the write fails.
                    outputCert.Dispose();
                }
            }
        }
    }

    public class EmailCertificateMetadataService : IEmailCertificateMetadataService
    {
        private readonly IEmailCertificateService emailCertificateService;
        /// <summary>
        /// Null results from the loader are stored too, so an id without metadata is not requested
        /// again.
        /// </summary>
        private readonly System.Collections.Concurrent.ConcurrentDictionary<long, EmailCertificateMetadata>
            certificatesById;

        public EmailCertificateMetadataService(IEmailCertificateService emailCertificateService)
        {
            this.certificatesById =
                new System.Collections.Concurrent.ConcurrentDictionary<long, EmailCertificateMetadata>();
            this.emailCertificateService = emailCertificateService;
        }

        public EmailCertificateMetadata GetCertificateMetadata(long emailСertificateId)
        {
            // An id of 0 returns null without a lookup and without caching.
            if (emailСertificateId == 0L)
            {
                return null;
            }

            // On a miss the metadata is loaded and stored; if another thread stores the same id
            // first, TryAdd keeps that value and the indexer returns it.
            if (!this.certificatesById.ContainsKey(emailСertificateId))
            {
                var certificate = this.LoadEmailCertificateMetadata(emailСertificateId);
                this.certificatesById.TryAdd(emailСertificateId, certificate);
            }

            return this.certificatesById[emailСertificateId];
        }

        private EmailCertificateMetadata LoadEmailCertificateMetadata(long emailCertificateId)
        {
            return this.emailCertificateService.GetCertificateMetadataById(emailCertificateId);
        }
    }
}
