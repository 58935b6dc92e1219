using System.Collections.Generic;

namespace Nortavex.Connectivity.eBilling
{
    /// <summary>
    /// Gives the credentials for the e-bill service provider: "username" and "password" as
    /// SecureString, or "certificate" as X509Certificate2; null when the user gives none.
    /// </summary>
    public interface ICredentialsProvider
    {
        Dictionary<string, object> GetCredentials();
    }
}
