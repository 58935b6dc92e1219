/*
 * Carries the new serialized token cache, the connector user id and the account user name after an
 * MSAL cache change. It is raised by PrimeTokenCacheStore.TokenCacheStoreUpdated.
 */
using System;

namespace Nortavex.Connectivity.Exchange
{
    public class TokenCacheStoreChangedEventArgs : EventArgs
    {
        public long ExternalConnectorUsedId { get; }

        public byte[] TokenCacheData { get; }

        public string ExchangeUserName { get; }

        public TokenCacheStoreChangedEventArgs(long externalConnectorUsedId, string userName, byte[] tokenCacheData)
        {
            this.ExternalConnectorUsedId = externalConnectorUsedId;
            this.ExchangeUserName = userName;
            this.TokenCacheData = tokenCacheData;
        }
    }
}
