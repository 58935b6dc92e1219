/*
 * Persists an MSAL user token cache as one byte array tied to a connector user id. MSAL's
 * before-access hook loads the bytes into the cache. The after-access hook saves changed state
 * back and raises TokenCacheStoreUpdated so callers can store it.
 */
using System;
using System.Diagnostics;
using Microsoft.Identity.Client;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Exchange
{
    public class PrimeTokenCacheStore
    {
        /// <summary>
        /// This is the only copy of the token state. It is replaced whenever MSAL reports a change.
        /// </summary>
        private byte[] tokenCacheData;
        private readonly long Identifier;
        public event EventHandler<TokenCacheStoreChangedEventArgs> TokenCacheStoreUpdated;
        static TraceSource ts = new TraceSource("Connectivity.Exchange");

        /// <summary>
        /// These hooks must be set before the client requests a token. Otherwise the cache is
        /// neither loaded nor saved.
        /// </summary>
        public void EnableSerialization(ITokenCache tokenCache) 
        {
            tokenCache.SetBeforeAccess(BeforeAccessNotification);
            tokenCache.SetAfterAccess(AfterAccessNotification);
        }

        public PrimeTokenCacheStore(long Identifier, byte[] tokenCacheData)
        {
            this.Identifier = Identifier;
            this.tokenCacheData = tokenCacheData;
        }

        void AfterAccessNotification(TokenCacheNotificationArgs args)
        {
            if (args.HasStateChanged)
            {
                // The whole cache is re-serialized in MSAL v3 format. Subscribers receive the same
                // array that Export returns.
                this.tokenCacheData = args.TokenCache.SerializeMsalV3();
                TokenCacheStoreUpdated?.Invoke(this, new TokenCacheStoreChangedEventArgs(Identifier, args.Account.Username, tokenCacheData));
            }
        }

        void BeforeAccessNotification(TokenCacheNotificationArgs args)
        {
            try
            {
                // Passing true clears the in-memory cache first, so the stored bytes fully replace
                // it on each access.
                args.TokenCache.DeserializeMsalV3(tokenCacheData, true);
            }
            catch (MsalClientException e)
            {
                // Parse failures are logged and swallowed, so the token request goes on without
                // the stored data.
                ts.Error(e, $"Failed to parse token cache data: {e}");
            }
        }

        public byte[] Export()
        {
            return tokenCacheData;
        }
    }
}
