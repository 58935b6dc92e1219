namespace Nortavex.Business.CRM.Activity;

using System;
using System.Security.Cryptography.X509Certificates;

public class EmailAccountCertificate
{
    /// <summary>
    /// Certificates without a private key form the chain. The one with a private key
    /// becomes the signing certificate; more than one is rejected.
    /// </summary>
    public EmailAccountCertificate(X509Certificate2Collection certificates)
    {
        this.TrustedChainCertificates = new X509Certificate2Collection();
        foreach (var cert in certificates)
        {
            if (cert.HasPrivateKey)
            {
                if (Certificate != null)
                {
                    throw new ArgumentException("Multiple certificates with a private key");
                }
                Certificate = cert;
                continue;
            }

            this.TrustedChainCertificates.Add(cert);
        }

        // A collection with no private-key certificate is rejected.
        if (Certificate == null)
        {
            throw new ArgumentException("No certificate with a private key");
        }
    }

    /// <summary>
    /// Own certificate with a private key
    /// </summary>
    public X509Certificate2 Certificate { get; }

    /// <summary>
    /// Certificates needed for full certificate chain evaluation to the trusted root
    /// </summary>
    public X509Certificate2Collection TrustedChainCertificates { get; }
}

public class EmailCertificateMetadata
{
    public long Id { get; set; }

    public string EmailAddress { get; set; }

    public DateTime ValidFrom { get; set; }

    public DateTime ValidUntil { get; set; }

    public string SubjectEmail { get; set; }

    public string IssuedBy { get; set; }

    public bool Active { get; set; }

    /// <summary>
    /// Uses local time. Both bounds are exclusive.
    /// </summary>
    public bool IsValidNow => DateTime.Now > ValidFrom && DateTime.Now < ValidUntil;

}
