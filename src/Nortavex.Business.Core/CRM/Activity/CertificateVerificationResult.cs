/*
 * Immutable outcome of a certificate check. It can only be built through Fail or Success, because
 * the constructor is private.
 */
namespace Nortavex.Business.CRM.Activity;

using System;
using System.Security.Cryptography.X509Certificates;

public class CertificateVerificationResult
{
    private CertificateVerificationResult()
    {
    }

    public bool HasErrors { get; private set; }

    public string[] Messages { get; private set; }

    /// <summary>
    /// HasErrors is true even when no messages are given; Fail() yields an empty Messages array.
    /// </summary>
    public static CertificateVerificationResult Fail(params string[] messages) 
        => new() { Messages = messages, HasErrors = true };

    /// <summary>
    /// Messages is never null here, so callers can enumerate it without a check.
    /// </summary>
    public static CertificateVerificationResult Success() 
        => new() { Messages = Array.Empty<string>(), HasErrors = false };
}
