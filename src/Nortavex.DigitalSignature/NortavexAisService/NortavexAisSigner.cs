/*
 * Obtains PDF signatures from a remote HTTP signing service that authenticates with a client
 * certificate. GetSignature posts the base64 digest together with the portal GUID and user name
 * captured at construction. It returns the base64-decoded signature from the JSON reply. Error
 * status codes are mapped to localized messages, logged, reported to system administrators and
 * thrown. One certificate-bearing HttpClientHandler is built lazily and shared by all instances.
 * GetSignerData supplies the PAdES size and responder URIs used when the PDF is prepared.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.DigitalSignature.ExternalSigner;
using Nortavex.DocumentServer.DigitalSignature;
using Nortavex.ObjectModel;

namespace Nortavex.DigitalSignature.NortavexAisService
{
    public class NortavexAisSigner : IExternalSigner
    {
        private static readonly TraceSource ts = new TraceSource("Portal.Documents.DigitalSignature");

        /// <summary>
        /// Created lazily under handlerLock and never replaced. The certificate of the first
        /// thumbprint that loads successfully stays in use for every later instance, whatever
        /// thumbprint that instance was given.
        /// </summary>
        private static HttpClientHandler httpClientHandler;
        private static object handlerLock = new object();

        private readonly string url;
        private readonly string clientCertificateThumbprint;
        private readonly string portalGuid;
        private readonly string userName;

        public NortavexAisSigner(OblaTec.BW2Browser.Portal portal, string url, string clientCertificateThumbprint)
        {
            // Empty thumbprints are rejected here as well as null ones, before any certificate
            // lookup.
            if (string.IsNullOrEmpty(clientCertificateThumbprint))
            {
                throw new ArgumentNullException(nameof(clientCertificateThumbprint));
            }

            this.url = url;
            this.clientCertificateThumbprint = clientCertificateThumbprint;
            // Both values are read once, so every request carries the portal user who was current
            // when the signer was created.
            this.portalGuid = portal.GUID;
            this.userName = portal.User.Name;
        }
        public byte[] GetSignature(byte[] digest)
        {
            var request = new SignRequest(digest, portalGuid, userName);
            byte[] result = null;

            // disposeHandler is false so that disposing each client leaves the shared static
            // handler usable for the next request.
            using (var client = new HttpClient(GetHttpClientHandler(clientCertificateThumbprint), false))
            using (var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json"))

            using (var response = client.PostAsync(url, content).GetAwaiter().GetResult())
            {
                // The POST blocks the calling thread. Any success status is parsed as a
                // SignResponse, whose Signature must be base64 text.
                if (response.IsSuccessStatusCode)
                { 
                    var signatureResponse = JsonConvert.DeserializeObject<SignResponse>(response.Content.ReadAsStringAsync().GetAwaiter().GetResult());
                    result = Convert.FromBase64String(signatureResponse.Signature);
                }
                else
                {
                    // This call always throws, so this branch never returns null.
                    ProcessResponseErrorStatusCode(response.StatusCode, response.ReasonPhrase);
                }
            }

            return result;
        }

        /// <summary>
        /// Maps the status to a message, for example 429 to SignatureServiceLimitReached and 404 to
        /// the unexpected-error text. It logs both the translated message and the raw status and
        /// reason, and asks the container's notification service to alert administrators. It then
        /// throws a LocalizableException carrying the same message.
        /// </summary>
        private void ProcessResponseErrorStatusCode(HttpStatusCode statusCode, string reason)
        {
            LocalizableMessage localizableMessage;
            switch (statusCode)
            {
                case HttpStatusCode.Forbidden:
                    localizableMessage = new LocalizableMessage("SignatureServiceAccessForbidden", "Signature service access is forbidden. Check your certificate data.");
                    break;
                case HttpStatusCode.ServiceUnavailable:
                    localizableMessage = new LocalizableMessage("SignatureServiceUnavailable", "Signature service is temporary unavailable. Please try again later.");
                    break;
                case (HttpStatusCode)429: // Too Many Requests - no enum for this constant
                    localizableMessage = new LocalizableMessage("SignatureServiceLimitReached", "Maximum limit of signatures reached.");
                    break;
                case HttpStatusCode.InternalServerError:
                    localizableMessage = new LocalizableMessage("SignatureServiceInternalError", "The server is currently unable to handle the request. Please contact the support team or try again later.");
                    break;
                default:
                    localizableMessage = new LocalizableMessage("SignatureServiceUnexpectedError", "The server returned unexpected error. Please contact the support team.");
                    break;
            }

            ts.Error(OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(localizableMessage));

            ts.Error($"Failed to retrieve digital signature from Nortavex AIS service. Status code: [{statusCode}]. Reason: [{reason}]");

            // The Try call's result is not checked, so the exception below is thrown whether or
            // not the notification was created.
            ContainerFactory
                .GetItem<OblaTec.BW2Browser.Tools.INotificationService>()
                .TryCreateSystemAdministratorNotification(
                    new NotificationParameters(
                        ItemUniqueId.Empty,
                        new LocalizableMessage(
                            "SignatureServiceError",
                            "Failed to retrieve digital signature from Nortavex AIS service"),
                        localizableMessage));

            throw new LocalizableException(localizableMessage);
        }

        /// <summary>
        /// Double-checked locking: the outer null test skips the lock once the handler exists, and
        /// the inner test stops two threads from both building one. If loading the certificate
        /// fails, the field stays null and the next call retries. The failure is logged and
        /// rethrown as SignatureServiceRequestFailed, naming the thumbprint.
        /// </summary>
        private static HttpClientHandler GetHttpClientHandler(string thumbprint)
        {
            if (httpClientHandler is null)
            {
                try
                {
                    lock (handlerLock)
                    {
                        if (httpClientHandler is null)
                        {
                            var handler = new HttpClientHandler
                            {
                                ClientCertificateOptions = ClientCertificateOption.Manual,
                            };

                            handler.ClientCertificates.Add(GetCertificate(thumbprint));
                            httpClientHandler = handler;
                        }
                    }
                }
                catch (Exception ex)
                {
                    ts.Error(ex, $"Failed to create HttpClientHandler with client certificate with thumbprint [{thumbprint}]");
                    var requestFailedException = new LocalizableException("SignatureServiceRequestFailed", "Operation failed: [{reason}]");
                    requestFailedException.LocalizableMessage.SetString("reason", $"Certificate with thumbprint [{thumbprint}] cannot be loaded");
                    throw requestFailedException;
                }
            }

            return httpClientHandler;
        }

        /// <summary>
        /// Searches the current user's personal store with validOnly false, so expired or untrusted
        /// certificates also match. With no match the collection is empty and col[0] throws, which
        /// GetHttpClientHandler turns into its localized error.
        /// </summary>
        private static X509Certificate2 GetCertificate(string thumbprint)
        {
            using (X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser))
            {
                store.Open(OpenFlags.ReadOnly);

                X509Certificate2Collection col = store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, false);
                store.Close();

                return col[0];
            }
        }

        public ExternalSignerData GetSignerData()
        {
            List<Uri> ocspResponderUris = new List<Uri> {
                new Uri("http://crl.swissdigicert.ch/sdcs-tss4.1.crl"),
                new Uri("http://crl.swissdigicert.ch/sdcs-root4.crl ")
                 };
            // PAdES type with 15000 as the size value; these URIs are passed in the OCSP
            // responder list.
            return new ExternalSignerData(ExternalSignatureType.PAdES, 15000, ocspResponderUris, null);
        }

        /// <summary>
        /// Serialized by Json.NET as Digest, PortalId and User, with the digest stored as base64.
        /// </summary>
        private class SignRequest
        {
            public SignRequest(byte[] digest, string portalGuid, string user)
            {
                Digest = Convert.ToBase64String(digest);
                PortalId = portalGuid;
                User = user;
            }

            public string Digest { get; }
            public string PortalId { get; }
            public string User { get; }
        }

        /// <summary>
        /// Only Signature is read from the reply; other JSON fields are ignored.
        /// </summary>
        private class SignResponse
        {
            public string Signature { get; set; }
        }

    }
}
