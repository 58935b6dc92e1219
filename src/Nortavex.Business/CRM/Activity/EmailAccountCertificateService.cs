/*
 * Loads an email account's stored certificate and its encrypted password from the database,
 * imports them into a certificate collection, and caches the result per account for a 120-second
 * sliding window. GetCertificate delegates to GetCertificateWithTrustChain, which checks the id
 * and the caller, looks in the cache, and on a miss calls LoadCertificateData. When an account has
 * no certificate or loading fails, a plain placeholder object is cached, so repeated calls return
 * null without querying again until it expires. Updates or deletes of email-account items trim the
 * cache, and evicted entries are disposed through the removal callback. Dispose detaches the event
 * handlers that the constructor attached.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Runtime.Caching;
using System.Security.Cryptography.X509Certificates;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser;
using OblaTec.BW2Global.Security;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Database;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Activity
{
    public class EmailAccountCertificateService : IEmailAccountCertificateService, IDisposable
    {
        /// <summary>
        /// Static, so every instance writes its warnings and errors to the same "Connectivity.Mail"
        /// source.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Connectivity.Mail");

        private readonly Portal portal;
        /// <summary>
        /// Keys are account ids as decimal strings; values are either an EmailAccountCertificate or
        /// a placeholder object meaning no certificate.
        /// </summary>
        private readonly MemoryCache certificateCache;
        private readonly CryptoProvider cryptoProvider;

        public EmailAccountCertificateService(Portal portal)
        {
            this.portal = portal;
            this.cryptoProvider = new CryptoProvider();
            certificateCache = new MemoryCache("Certificates");

            // With a null portal no event handlers are attached, and Dispose skips the matching
            // detach.
            if (portal != null)
            {
                portal.Application.ItemDelete += Application_ItemEvent;
                portal.Application.ItemUpdated += Application_ItemEvent;
            }
        }

        public X509Certificate2 GetCertificate(long emailAccountId)
        {
            // The null-conditional yields null when the account has no usable certificate.
            return GetCertificateWithTrustChain(emailAccountId)?.Certificate;
        }

        public EmailAccountCertificate GetCertificateWithTrustChain(long emailAccountId)
        {
            // An id of 0 is rejected before any cache or database access.
            if (emailAccountId == 0)
            {
                throw new ArgumentException("emailAccountId");
            }

            // The caller check runs on every call before the cache lookup, so a cached certificate
            // is never returned to a caller that is not an API user.
            if (!portal.User.IsAPIUser)
            {
                throw new InvalidOperationException("Private certificates are available only for the service");
            }

            // Get returns null only on a miss; the placeholder object keeps a known "no
            // certificate" result from counting as a miss.
            var cacheObject = certificateCache.Get(emailAccountId.ToString());
            if (cacheObject == null)
            {
                (var certData, var password) = LoadCertificateData(emailAccountId);
                if (certData != null)
                {
                    var certificates = new X509Certificate2Collection();
                    certificates.Import(certData, password, X509KeyStorageFlags.PersistKeySet );
                    cacheObject = new EmailAccountCertificate(certificates);
                }
                else
                {
                    // Caches the absence of a certificate, so for example ten calls within 120
                    // seconds for an account without one cause a single query.
                    cacheObject = new object();
                }

                // The sliding expiration restarts with each Get, so an entry read at least every
                // 120 seconds stays cached.
                certificateCache.Add(emailAccountId.ToString(), cacheObject, new CacheItemPolicy
                {
                    RemovedCallback = CertificateRemovedFromCache,
                    SlidingExpiration = TimeSpan.FromSeconds(120)
                });
            }

            // The as-cast turns the placeholder into null for the caller.
            return cacheObject as EmailAccountCertificate;
        }
        /// <summary>
        /// Runs on expiry, on trimming and on removal; the as-cast skips the placeholder, which is
        /// not IDisposable.
        /// </summary>
        private void CertificateRemovedFromCache(CacheEntryRemovedArguments arguments)
        {
            (arguments.CacheItem.Value as IDisposable)?.Dispose();
        }

        /// <summary>
        /// Returns the certificate bytes and the decrypted password, or (null, null) when the
        /// account has no certificate or any step throws.
        /// </summary>
        private (byte[], string) LoadCertificateData(long emailAccountId)
        {
            // Declared outside the try so the catch can include the address in its log; it is
            // still null if the failure happens before the address is read.
            string email = null;
            try
            {
                var sql = $@"SELECT EmailAccount_ID, EmailAccount_Email, EmailAccount_Certificate, EmailAccount_CertificateSalt, EmailAccount_CertificatePasswordEncrypted
FROM terpEmailAccounts
WHERE EmailAccount_ID = {emailAccountId}";

                var table = portal.GetTableNoCacheUpdate(sql);

                // The exception thrown for a missing account is caught below, logged, and ends in
                // (null, null).
                if (table.RowCount == 0)
                {
                    throw new ArgumentException($"Email account for id [{emailAccountId}] not found");
                }
                email = table.GetValueAsString(0, "EmailAccount_Email");

                byte[] certificateData = table.GetValueAsBinary(0, "EmailAccount_Certificate");
                // A null or empty blob stops here, before any password decryption.
                if (certificateData == null || certificateData.Length == 0)
                {
                    trace.Warning1("Email account [" + email + "] has no private certificate");
                    return (null, null);
                }

                var encryptedPasword = table.GetValueAsString(0, "EmailAccount_CertificatePasswordEncrypted");
                var salt = table.GetValueAsInt32(0, "EmailAccount_CertificateSalt");

                // The salt stored on the same row is passed along with the encrypted text to
                // recover the import password.
                var password = cryptoProvider.DecryptPassword(encryptedPasword, salt);

                return (certificateData, password);
            }
            catch (Exception exc)
            {
                // Exceptions are logged and swallowed, so the caller caches the placeholder.
                trace.Error1(exc, "Failed to load private certificate for email account [" + email + "]");
            }

            return (null, null);
        }

        private void Application_ItemEvent(long itemId, BusinessObjectInfo boi)
        {
            // Only changes to email-account items matter; events for every other business object
            // are ignored.
            if (boi.ID == Constants.Activities.Objects.EmailAccount.Id)
            {
                // Trim(100) removes 100 percent of the entries, so the whole cache is cleared
                // instead of one account's entry, and each removed certificate is disposed by the
                // callback.
                certificateCache.Trim(100);
            }
        }

        /// <summary>
        /// Detaches the handlers so the application's events no longer call into this instance.
        /// </summary>
        public void Dispose()
        {
            if (portal != null)
            {
                portal.Application.ItemDelete -= Application_ItemEvent;
                portal.Application.ItemUpdated -= Application_ItemEvent;
            }
        }
    }
}
