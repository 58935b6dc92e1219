/*
 * Runs Google's OAuth consent flow and turns stored tokens into credentials; subclasses supply
 * only the scopes. Authorize parses the client secrets in connectorData and lets
 * GoogleWebAuthorizationBroker write tokens into a PrimeDataStore seeded from userData. It then
 * returns that store's XML export. GetUserCredential reads the token back from such a store and
 * refreshes it when stale, and GetAccessToken returns just its access token. Token errors and
 * malformed secrets become LocalizableException or GoogleAuthorizationException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Auth.OAuth2.Flows;
using Google.Apis.Auth.OAuth2.Responses;
using Google.Apis.Util.Store;
using Newtonsoft.Json;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Google
{
  public abstract class GoogleAuthorization
  {
    readonly static TraceSource ts = new TraceSource("Connectivity.Google");

    /// <summary>
    /// Each subclass implements this, and the result goes to both the broker and the code flow, so
    /// both request the same scopes.
    /// </summary>
    protected abstract string[] GetScopes();

    public async Task<string> Authorize(string connectorData, string userData, string userId, long externalConnectorUserId, CancellationToken token)
    {
      if (string.IsNullOrEmpty(connectorData))
      {
        throw new ArgumentException("connectorData");
      }

      string[] Scopes = GetScopes();

      // The broker stores tokens under userId through this store, and the store's export after the
      // call is the method's result.
      PrimeDataStore dataStore = new PrimeDataStore(externalConnectorUserId, userId, userData);

      try
      {
        using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(connectorData)))
        {
          await GoogleWebAuthorizationBroker.AuthorizeAsync(
                  (await GoogleClientSecrets.FromStreamAsync(ms, token)).Secrets,
                  Scopes,
                  userId,
                  token,
                  dataStore);
        }
      }
      catch (TokenResponseException tokenResponseException)
      {
        // An error code in the token response is reported as a localizable not-authenticated
        // error; without one the original exception is rethrown.
        if (tokenResponseException.Error != null && !string.IsNullOrEmpty(tokenResponseException.Error.Error))
        {
          throw new LocalizableException("YouAreNotAuthenticated", "You are not authenticated");
        }

        throw;
      }
      catch (AggregateException exception)
      {
        // Applies the same mapping to a token failure wrapped in an AggregateException.
        if (exception.InnerException != null)
        {
          TokenResponseException tokenResponseException = exception.InnerException as TokenResponseException;
          if (tokenResponseException != null && tokenResponseException.Error != null && !string.IsNullOrEmpty(tokenResponseException.Error.Error))
          {
            throw new LocalizableException("YouAreNotAuthenticated", "You are not authenticated");
          }
        }

        throw;
      }
      catch (JsonReaderException exception)
      {
        // Malformed JSON in connectorData surfaces here, and the parser message fills the
        // {message} slot.
        LocalizableException e = new LocalizableException("WrongConnectorData", "Wrong connector secret data: [{message}]");
        e.LocalizableMessage.SetString("message", exception.Message);
        throw e;
      }
      catch (InvalidOperationException exception)
      {
        LocalizableException e = new LocalizableException("WrongConnectorData", "Wrong connector secret data: [{message}]");
        e.LocalizableMessage.SetString("message", exception.Message);
        throw e;
      }

      return dataStore.Export();
    }

    public UserCredential GetUserCredential(string userId, string connectorData, PrimeDataStore dataStore, CancellationToken cancelToken)
    {
      string[] Scopes = GetScopes();

      TokenResponse token;

      try
      {
        // GetAsync completes synchronously, so .Result does not wait. A missing key gives null,
        // and any failure, including one where an unreadable entry was dropped, becomes Not
        // authorized.
        token = dataStore.GetAsync<TokenResponse>(userId).Result;
      }
      catch (Exception exception)
      {
        ts.Error1(exception, "Failed to retrieve token from dataStore");
        throw new GoogleAuthorizationException("Not authorized");
      }

      using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(connectorData)))
      {
        GoogleAuthorizationCodeFlow flow = new GoogleAuthorizationCodeFlow(new GoogleAuthorizationCodeFlow.Initializer
        {
          ClientSecrets = GoogleClientSecrets.FromStream(ms).Secrets,
          Scopes = Scopes,
          DataStore = dataStore
        });

        // A missing token, or a stale one with no refresh token, fails here, and a fresh token is
        // used as is. For example, a stale token that has a refresh token falls through to the
        // next branch.
        if (flow.ShouldForceTokenRetrieval() || token == null || (token.RefreshToken == null && token.IsStale))
        {
          throw new GoogleAuthorizationException("Not authorized");
        }
        else if (token.IsStale)
        {
          TokenResponse newToken = flow.RefreshTokenAsync(userId, token.RefreshToken, cancelToken).Result;

          // The refresh response may come without a refresh token, so the old one is kept to allow
          // later refreshes.
          if (newToken.RefreshToken == null)
          {
            newToken.RefreshToken = token.RefreshToken;
          }

          token = newToken;
          // Writing the token back raises DataStoreChanged, so handlers receive an export that
          // contains the refreshed token.
          dataStore.StoreAsync(userId, token);
        }

        return new UserCredential(flow, userId, token);
      }
    }

    public string GetAccessToken(string userId, string connectorData, PrimeDataStore dataStore, CancellationToken cancelToken)
    {
      var credential = GetUserCredential(userId, connectorData, dataStore, cancelToken);
      return credential.Token.AccessToken;
    }

  }

  public class GoogleAuthorizationException : Exception
  {
    public GoogleAuthorizationException(string message)
        : base(message)
    {

    }

    public GoogleAuthorizationException(string message, Exception exception)
        : base(message, exception)
    {

    }
  }
}
