/*
 * Tests token retrieval from a PrimeTokenCacheStore through the Exchange, IMAP, POP3 and SMTP
 * authorization classes against the local identity server of IdentityServerFixture. xUnit creates
 * that fixture once and shares it through IClassFixture. A test first signs a user in through the
 * fixture, which hooks the store into the client's token cache. It then hands the store, or a new
 * store built from its Export bytes, to an authorization object. Record subscribes to
 * TokenCacheStoreUpdated so a test can count and inspect the change events, and Claim reads
 * access-token claims to check which scopes were granted.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Identity.Client;
using Xunit;

namespace Nortavex.Connectivity.Exchange.Tests
{
    public class MicrosoftIdentityAuthorizationTests : IClassFixture<IdentityServerFixture>
    {
        private const string Anna = "anna@example.test";
        /// <summary>
        /// Every sign-in asks for this one scope only, and the other modes' scopes are then
        /// obtained from the cached account, as EachModeGetsATokenForItsOwnScopes checks.
        /// </summary>
        private static readonly string[] ExchangeScopes = { "EWS.AccessAsUser.All" };
        private readonly IdentityServerFixture server;

        public MicrosoftIdentityAuthorizationTests(IdentityServerFixture server)
        {
            this.server = server;
        }

        [Fact]
        public void SignInSavesTheCacheAndAnnouncesIt()
        {
            // 42 is the connector id the store reports in its change events, and null starts it
            // with an empty cache.
            var store = new PrimeTokenCacheStore(42, null);
            var changes = Record(store);

            server.SignIn(store, Anna, ExchangeScopes);

            Assert.NotEmpty(changes);
            // Only the last event is checked because the test allows the sign-in to save the cache
            // more than once; that event's data must equal what Export returns now.
            TokenCacheStoreChangedEventArgs last = changes[changes.Count - 1];
            Assert.Equal(42, last.ExternalConnectorUsedId);
            Assert.Equal(Anna, last.ExchangeUserName);
            Assert.NotNull(store.Export());
            Assert.Equal(store.Export(), last.TokenCacheData);
        }

        [Fact]
        public void SavedCacheGivesBackTheSignedInTokenWithoutAnnouncingAChange()
        {
            var signInStore = new PrimeTokenCacheStore(42, null);
            AuthenticationResult signIn = server.SignIn(signInStore, Anna, ExchangeScopes);
            // The second store gets its data only from Export, so this covers the round trip
            // through bytes.
            var store = new PrimeTokenCacheStore(42, signInStore.Export());
            var changes = Record(store);

            string accessToken = new ExchangeOAuth2Authorization(IdentityServerFixture.ClientId, server.Authority).GetAccessToken(store);

            Assert.Equal(signIn.AccessToken, accessToken);
            Assert.Empty(changes);
        }

        [Theory]
        [InlineData("Exchange", "EWS.AccessAsUser.All")]
        [InlineData("Imap", "https://outlook.office.com/IMAP.AccessAsUser.All https://outlook.office.com/SMTP.Send")]
        [InlineData("Pop3", "https://outlook.office.com/POP.AccessAsUser.All https://outlook.office.com/SMTP.Send")]
        [InlineData("Smtp", "https://outlook.office.com/SMTP.Send")]
        public void EachModeGetsATokenForItsOwnScopes(string mode, string expectedScopes)
        {
            var store = new PrimeTokenCacheStore(42, null);
            server.SignIn(store, Anna, ExchangeScopes);

            string accessToken = CreateAuthorization(mode).GetAccessToken(store);

            // scp holds the granted scopes and upn the signed-in user, so the token is for the
            // account the cache held.
            Assert.Equal(expectedScopes, Claim(accessToken, "scp"));
            Assert.Equal(Anna, Claim(accessToken, "upn"));
        }

        [Fact]
        public void RenewedTokenIsAnnouncedAndKeptInTheStore()
        {
            var store = new PrimeTokenCacheStore(7, null);
            server.SignIn(store, Anna, ExchangeScopes);
            var changes = Record(store);
            var smtp = new SmtpOAuth2Authorization(IdentityServerFixture.ClientId, server.Authority);

            string accessToken = smtp.GetAccessToken(store);

            TokenCacheStoreChangedEventArgs change = Assert.Single(changes);
            Assert.Equal(7, change.ExternalConnectorUsedId);
            Assert.Equal(Anna, change.ExchangeUserName);
            Assert.Equal(store.Export(), change.TokenCacheData);
            Assert.Equal(accessToken, smtp.GetAccessToken(new PrimeTokenCacheStore(7, change.TokenCacheData)));
        }

        [Theory]
        [InlineData(null)]
        [InlineData("not a token cache")]
        public void StoreWithoutReadableAccountIsRefused(string cacheText)
        {
            var store = new PrimeTokenCacheStore(42, cacheText == null ? null : Encoding.UTF8.GetBytes(cacheText));

            var error = Assert.Throws<MicrosoftIdentityException>(() => CreateAuthorization("Imap").GetAccessToken(store));

            Assert.Equal("No account is retrieved by token", error.Message);
        }

        [Fact]
        public void StoreWithTwoAccountsIsRefused()
        {
            var store = new PrimeTokenCacheStore(42, null);
            server.SignIn(store, Anna, ExchangeScopes);
            server.SignIn(store, "ben@example.test", ExchangeScopes);

            var error = Assert.Throws<MicrosoftIdentityException>(() => CreateAuthorization("Exchange").GetAccessToken(store));

            Assert.StartsWith("Retrieved 2 accounts [", error.Message);
        }

        [Fact]
        public void RefusedRenewalAsksToSignInAgain()
        {
            var store = new PrimeTokenCacheStore(42, null);
            server.SignIn(store, Anna, ExchangeScopes);
            byte[] beforeRenewal = store.Export();
            // Renewing gives up the refresh token that the older copy of the cache still holds.
            CreateAuthorization("Smtp").GetAccessToken(store);

            var error = Assert.Throws<MicrosoftIdentityException>(() => CreateAuthorization("Imap").GetAccessToken(new PrimeTokenCacheStore(42, beforeRenewal)));

            Assert.StartsWith("OAuth2 authorization failed. ", error.Message);
            Assert.IsType<MsalUiRequiredException>(error.InnerException);
        }

        [Fact]
        public void UnauthorizedAnswerIsRecognisedOnlyAsDirectInnerException()
        {
            WebException unauthorized = Get(server.BaseUrl + "oidc/userinfo");
            WebException notFound = Get(server.BaseUrl + "nothing-here");

            Assert.True(AuthorizationExceptionHelper.IsUnauthorizedError(new InvalidOperationException("wrapped", unauthorized)));
            Assert.False(AuthorizationExceptionHelper.IsUnauthorizedError(unauthorized));
            Assert.False(AuthorizationExceptionHelper.IsUnauthorizedError(new InvalidOperationException("wrapped", notFound)));
            Assert.False(AuthorizationExceptionHelper.IsUnauthorizedError(null));
        }

        /// <summary>
        /// Maps a mode name to its authorization class, and any other name, including Smtp, falls
        /// through to SMTP.
        /// </summary>
        private MicrosoftIdentityAuthorization CreateAuthorization(string mode)
        {
            switch (mode)
            {
                case "Exchange": return new ExchangeOAuth2Authorization(IdentityServerFixture.ClientId, server.Authority);
                case "Imap": return new ImapOAuth2Authorization(IdentityServerFixture.ClientId, server.Authority);
                case "Pop3": return new Pop3OAuth2Authorization(IdentityServerFixture.ClientId, server.Authority);
                default: return new SmtpOAuth2Authorization(IdentityServerFixture.ClientId, server.Authority);
            }
        }

        /// <summary>
        /// Subscribing after setup means that only events from the action under test are counted,
        /// and the handler adds each event as it is raised.
        /// </summary>
        private static List<TokenCacheStoreChangedEventArgs> Record(PrimeTokenCacheStore store)
        {
            var changes = new List<TokenCacheStoreChangedEventArgs>();
            store.TokenCacheStoreUpdated += (sender, e) => changes.Add(e);
            return changes;
        }

        /// <summary>
        /// Decodes the JWT payload, which is the second dot-separated part in base64url: - becomes
        /// +, _ becomes /, and = padding is added up to a multiple of four. For example, a
        /// 22-character payload gets (4 - 22 % 4) % 4 = 2 padding characters. The regex matches
        /// only string values, and a missing claim gives an empty string.
        /// </summary>
        private static string Claim(string jwt, string name)
        {
            string payload = jwt.Split('.')[1].Replace('-', '+').Replace('_', '/');
            payload = payload.PadRight(payload.Length + (4 - payload.Length % 4) % 4, '=');
            string json = Encoding.UTF8.GetString(Convert.FromBase64String(payload));
            return Regex.Match(json, "\"" + name + "\":\"([^\"]*)\"").Groups[1].Value;
        }

        /// <summary>
        /// Returns the WebException a request throws, or null when it succeeds. The response is
        /// disposed in the success case.
        /// </summary>
        private static WebException Get(string url)
        {
            try
            {
                using (WebRequest.Create(url).GetResponse())
                {
                    return null;
                }
            }
            catch (WebException e)
            {
                return e;
            }
        }
    }
}
