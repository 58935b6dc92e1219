/*
 * Declares the contract for email certificates held per address. It covers existence and
 * verification checks, fetching an encryption certificate, and reading metadata by address, id or
 * thumbprint. It also covers creating, deleting and activating certificates. Creation and deletion
 * each come in two forms, one without a DBScript and one that takes the caller's DBScript.
 */
using OblaTec.BW2Browser.Database;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace Nortavex.Business.CRM.Activity
{
    public interface IEmailCertificateService
    {
        bool ActiveCertificateExists(string email);
        CertificateVerificationResult VerifyCertificateById(long emailCertificateId);
        X509Certificate2 GetEncryptionCertificateByEmail(string email);

        IReadOnlyList<EmailCertificateMetadata> GetCertificateMetadataByEmail(string email);
        EmailCertificateMetadata GetCertificateMetadataById(long emailCertificateId);
        EmailCertificateMetadata GetCertificateMetadataByThumbprint(string thumbprint);

        void CreateCertificate(string email, X509Certificate2 certificate, X509Certificate2Collection trustChain, bool activate);
        void CreateCertificateToDbScript(DBScript dbs, string email, X509Certificate2 certificate, X509Certificate2Collection trustChain, bool activate);
        void DeleteCertificate(long emailCertificateId);
        /// <summary>
        /// Deletes by email address rather than by id, unlike DeleteCertificate, and takes the
        /// caller's DBScript.
        /// </summary>
        void DeleteCertificatesToDbScript(DBScript dbs, string email);
        void ActivateCertificate(long emailCertificateId);
    }
}
