/*
 * Tests the Google calendar and mail authorization classes. Authorize is tested for its checks on
 * the connector secret JSON, and GetUserCredential and GetAccessToken for turning a token held in
 * a PrimeDataStore into a credential. StoreWith puts a TokenResponse under the user id, the key
 * the authorization reads back. ConnectorData is a client-secrets JSON in the
 * installed-application form, and the credentials built from it carry the scope of the chosen
 * mode.
 */
using System;
using System.Threading;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Auth.OAuth2.Responses;
using Xunit;

namespace Nortavex.Connectivity.Google.Tests
{
    public class GoogleAuthorizationTests
    {
        private const string UserId = "4711";
        private const string ConnectorData = "{\"installed\":{\"client_id\":\"client-1.apps.example.test\",\"client_secret\":\"secret-1\"}}";

        [Theory]
        [InlineData(null)]
        [InlineData("")]
        public void SignInWithoutConnectorSecretIsRejected(string connectorData)
        {
            // Assert.ThrowsAsync returns a task, and .Result waits for it and yields the caught
            // exception.
            var error = Assert.ThrowsAsync<ArgumentException>(() => new GoogleMailAuthorization().Authorize(connectorData, null, UserId, 42, CancellationToken.None)).Result;

            Assert.Equal("connectorData", error.Message);
        }

        [Theory]
        [InlineData("not json at all")]
        [InlineData("{}")]
        public void SignInWithWrongConnectorSecretSaysSo(string connectorData)
        {
            var error = Assert.ThrowsAsync<LocalizableException>(() => new GoogleCalendarAuthorization().Authorize(connectorData, null, UserId, 42, CancellationToken.None)).Result;

            Assert.Equal("WrongConnectorData", error.LocalizableMessage.TranslationKey);
            Assert.StartsWith("Wrong connector secret data: [", error.Message);
        }

        [Theory]
        [InlineData("Calendar", "https://www.googleapis.com/auth/calendar")]
        [InlineData("Mail", "https://mail.google.com/")]
        public void StoredValidTokenGivesACredentialForTheModesScope(string mode, string scope)
        {
            GoogleAuthorization authorization = mode == "Calendar" ? (GoogleAuthorization)new GoogleCalendarAuthorization() : new GoogleMailAuthorization();
            // The token is fresh, issued now and valid for an hour, so its access token is
            // returned unchanged.
            PrimeDataStore store = StoreWith(new TokenResponse { AccessToken = "at-1", RefreshToken = "rt-1", ExpiresInSeconds = 3600, IssuedUtc = DateTime.UtcNow });

            UserCredential credential = authorization.GetUserCredential(UserId, ConnectorData, store, CancellationToken.None);

            Assert.Equal("at-1", credential.Token.AccessToken);
            Assert.Equal(UserId, credential.UserId);
            // The flow is an AuthorizationCodeFlow that holds exactly the one scope of the mode.
            Assert.Equal(new[] { scope }, ((AuthorizationCodeFlow)credential.Flow).Scopes);
            Assert.Equal("at-1", authorization.GetAccessToken(UserId, ConnectorData, store, CancellationToken.None));
        }

        [Fact]
        public void MissingOrExpiredUnrenewableTokenIsNotAuthorized()
        {
            var authorization = new GoogleMailAuthorization();
            // Issued two hours ago with a one-hour lifetime and no refresh token, this token has
            // expired and cannot be renewed.
            PrimeDataStore expired = StoreWith(new TokenResponse { AccessToken = "at-1", ExpiresInSeconds = 3600, IssuedUtc = DateTime.UtcNow.AddHours(-2) });

            // An empty store and an expired token that cannot be renewed give the same exception
            // and the same message.
            var none = Assert.Throws<GoogleAuthorizationException>(() => authorization.GetUserCredential(UserId, ConnectorData, new PrimeDataStore(42, "anna@example.test", null), CancellationToken.None));
            var stale = Assert.Throws<GoogleAuthorizationException>(() => authorization.GetUserCredential(UserId, ConnectorData, expired, CancellationToken.None));

            Assert.Equal("Not authorized", none.Message);
            Assert.Equal("Not authorized", stale.Message);
        }

        [Fact]
        public void UnreadableStoredTokenIsNotAuthorizedAndDropped()
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);
            // A string is stored where a TokenResponse is expected. The failed read must also
            // remove the entry, which the null from GetAsync<string> afterwards shows.
            store.StoreAsync(UserId, "not a token").Wait();

            var error = Assert.Throws<GoogleAuthorizationException>(() => new GoogleMailAuthorization().GetUserCredential(UserId, ConnectorData, store, CancellationToken.None));

            Assert.Equal("Not authorized", error.Message);
            Assert.Null(store.GetAsync<string>(UserId).Result);
        }

        private static PrimeDataStore StoreWith(TokenResponse token)
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);
            store.StoreAsync(UserId, token).Wait();
            return store;
        }
    }
}
