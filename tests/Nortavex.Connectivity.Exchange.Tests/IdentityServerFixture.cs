using System;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Identity.Client;
using StandIn.IdentityServer;

namespace Nortavex.Connectivity.Exchange.Tests
{
    /// <summary>
    /// Starts the identity server stand-in on 127.0.0.1 (free port) and lets this process trust its
    /// certificate, and only that one.
    /// </summary>
    public sealed class IdentityServerFixture : IDisposable
    {
        public const string ClientId = "mail-client";
        public const string Password = "secret";

        private readonly IdentityServer server;
        private static string trustedHash;

        public IdentityServerFixture()
        {
            server = new IdentityServer(0);
            server.AddUser("anna@example.test", Password);
            server.AddUser("ben@example.test", Password);
            server.Start();
            TrustOnly(server.Certificate);
        }

        /// <summary>The authority URL setting pointing at the stand-in.</summary>
        public string Authority => server.BaseUrl + "tfp/standin/signin/";

        public string BaseUrl => server.BaseUrl;

        /// <summary>
        /// Signs a user in as the mail account setup does, with the store hooked into the client's
        /// cache; the password grant stands for the interactive sign-in.
        /// </summary>
        public AuthenticationResult SignIn(PrimeTokenCacheStore store, string userName, params string[] scopes)
        {
            IPublicClientApplication client = PublicClientApplicationBuilder.Create(ClientId).WithAuthority(Authority, true).Build();
            store.EnableSerialization(client.UserTokenCache);
            return client.AcquireTokenByUsernamePassword(scopes, userName, Password).ExecuteAsync().Result;
        }

        public void Dispose()
        {
            server.Dispose();
        }

        private static void TrustOnly(X509Certificate2 certificate)
        {
            trustedHash = certificate.GetCertHashString();
            ServicePointManager.ServerCertificateValidationCallback = (sender, cert, chain, errors) => cert != null && cert.GetCertHashString() == trustedHash;
            // Mono's HttpClient (used by MSAL) consults the callback above only when its TLS
            // settings ask for it.
            Type settingsType = Type.GetType("Mono.Security.Interface.MonoTlsSettings, Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756");
            if (settingsType != null)
            {
                object settings = settingsType.GetProperty("DefaultSettings").GetValue(null);
                settingsType.GetProperty("UseServicePointManagerCallback").SetValue(settings, (bool?)true);
            }
        }
    }
}
