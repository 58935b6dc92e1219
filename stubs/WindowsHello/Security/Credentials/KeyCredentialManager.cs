// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Windows.Foundation;
using Windows.Security.Credentials.UI;

namespace Windows.Security.Credentials
{
    /// <summary>
    /// Creates and opens users' keys. Each key is a 2048-bit RSA key pair kept in a file per user
    /// name under the local application data folder.
    /// </summary>
    public static class KeyCredentialManager
    {
        public static IAsyncOperation<bool> IsSupportedAsync()
        {
            return new TaskAsyncOperation<bool>(() => true);
        }

        public static IAsyncOperation<KeyCredentialRetrievalResult> RequestCreateAsync(string name, KeyCredentialCreationOption option)
        {
            return new TaskAsyncOperation<KeyCredentialRetrievalResult>(() =>
            {
                var file = KeyFile(name);
                if (File.Exists(file) && option == KeyCredentialCreationOption.FailIfExists)
                {
                    return new KeyCredentialRetrievalResult(KeyCredentialStatus.CredentialAlreadyExists, null);
                }

                var consent = UserConsentVerifier.RequestVerificationAsync("Create a passkey for " + name + "?").AsTask().Result;
                if (consent != UserConsentVerificationResult.Verified)
                {
                    return new KeyCredentialRetrievalResult(KeyCredentialStatus.UserCanceled, null);
                }

                using (var rsa = new RSACryptoServiceProvider(2048))
                {
                    var keyXml = rsa.ToXmlString(true);
                    Directory.CreateDirectory(Path.GetDirectoryName(file));
                    File.WriteAllText(file, keyXml);
                    return new KeyCredentialRetrievalResult(KeyCredentialStatus.Success, new KeyCredential(name, keyXml));
                }
            });
        }

        public static IAsyncOperation<KeyCredentialRetrievalResult> OpenAsync(string name)
        {
            return new TaskAsyncOperation<KeyCredentialRetrievalResult>(() =>
            {
                var file = KeyFile(name);
                return File.Exists(file)
                    ? new KeyCredentialRetrievalResult(KeyCredentialStatus.Success, new KeyCredential(name, File.ReadAllText(file)))
                    : new KeyCredentialRetrievalResult(KeyCredentialStatus.NotFound, null);
            });
        }

        private static string KeyFile(string name)
        {
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(name ?? string.Empty));
                var fileName = string.Concat(hash.Select(b => b.ToString("x2"))) + ".key";
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WindowsHelloStandIn", fileName);
            }
        }
    }
}
