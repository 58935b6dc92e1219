/*
 * Gets OAuth 2.0 tokens from the Microsoft identity platform through an MSAL public client, and
 * each subclass supplies the scopes. Authorize runs an interactive sign-in for a connector user,
 * starting from an empty cache store, and returns the account name plus the serialized token
 * cache. GetAccessToken later takes a store holding such bytes and silently gets a token for its
 * single cached account. Every call builds a new client, so the token state survives only in the
 * PrimeTokenCacheStore bytes. EnableSerialization must be called before any token request.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Identity.Client;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Exchange
{
    public abstract class MicrosoftIdentityAuthorization
    {
        private string clientId;
        private string authorityUrl;
        private static readonly TraceSource ts = new TraceSource("Connectivity.Exchange");
        /// <summary>
        /// The same scopes are used for both interactive and silent requests, so a later silent
        /// call can reuse the token granted at sign-in.
        /// </summary>
        protected abstract string[] GetScopes();

        public MicrosoftIdentityAuthorization(string clientId, string authorityUrl)
        {
            this.clientId = clientId;
            this.authorityUrl = authorityUrl;
        }

        public async Task<MicrosoftIdentityAuthorizationResult> Authorize(long externalConnectorUserId, CancellationToken token)
        {
            // The store starts with no cache data. It is filled by the after-access hook once MSAL
            // writes the new tokens.
            var tokenStore = new PrimeTokenCacheStore(externalConnectorUserId, null);
            string[] scopes = GetScopes();
            // The second argument asks MSAL to validate the authority URL.
            IPublicClientApplication client = PublicClientApplicationBuilder.Create(clientId).WithAuthority(authorityUrl, true).Build();
            tokenStore.EnableSerialization(client.UserTokenCache);
            AuthenticationResult tokenResult;
            try
            {
                tokenResult = await client.AcquireTokenInteractive(scopes).ExecuteAsync(token);
            }
            catch(MsalException e)
            {
                // The MSAL error is logged here, because the localizable exception thrown next
                // does not carry it as an inner exception.
                ts.Error(e, $"Error Acquiring Token");
                throw new LocalizableException("YouAreNotAuthenticated", "You are not authenticated");
            }
            if (tokenResult == null)
            {
                throw new LocalizableException("YouAreNotAuthenticated", "You are not authenticated");
            }

            // Export runs after ExecuteAsync has finished, so it returns the cache bytes saved by
            // the after-access hook during sign-in.
            return new MicrosoftIdentityAuthorizationResult(tokenResult.Account.Username, tokenStore.Export());
        }

        public string GetAccessToken(PrimeTokenCacheStore tokenStore)
        {
                string[] scopes = this.GetScopes();
                AuthenticationResult tokenResult = null;

                IPublicClientApplication client = PublicClientApplicationBuilder.Create(clientId).WithAuthority(authorityUrl, true).Build();
                tokenStore.EnableSerialization(client.UserTokenCache);
                // This blocks on the async call because the method is synchronous.
                var accounts = client.GetAccountsAsync().Result;
                
                // Exactly one cached account is required. With two, for example, the message lists
                // both user names.
                if (!accounts.Any())
                {
                    throw new MicrosoftIdentityException("No account is retrieved by token");
                }
                
                if (accounts.Count() > 1)
                {
                    throw new MicrosoftIdentityException($"Retrieved {accounts.Count()} accounts [{string.Join(",", accounts.Select(x => x.Username))}] by token");
                }
                
                try
                {
                    // This uses the cached or refresh token with no prompt. MSAL throws
                    // MsalUiRequiredException when the user must sign in again.
                    tokenResult = client.AcquireTokenSilent(scopes, accounts.Single()).ExecuteAsync().Result;
                }                
                catch(MsalUiRequiredException e)
                {
                    RethrowAsAuthorizationException(e);
                }
                catch (AggregateException e)
                {
                    var msalUiRequiredException = e.Flatten().InnerExceptions.OfType<MsalUiRequiredException>().FirstOrDefault();
                    if (msalUiRequiredException != null)
                    {
                        RethrowAsAuthorizationException(msalUiRequiredException);
                    }
                    throw;
                }

                if (tokenResult == null)
                {
                    throw new MicrosoftIdentityException("OAuth2 authorization failed");
                }

                return tokenResult.AccessToken;
        }

        /// <summary>
        /// Always throws. The MSAL message and its inner message are joined with no separator
        /// between them.
        /// </summary>
        static void RethrowAsAuthorizationException(MsalUiRequiredException ex)
        {
            string errorMessage = "OAuth2 authorization failed. " + ex.Message;
            if (ex.InnerException != null)
            {
                errorMessage += ex.InnerException.Message;
            }
            throw new MicrosoftIdentityException(errorMessage, ex);
        }
    }
}
