/*
 * Tests PrimeDataStore, the store the Google client library writes tokens to. Values are held per
 * key and exported as one string, and a store built with that string reads them back. Each
 * StoreAsync, DeleteAsync and ClearAsync raises DataStoreChanged, carrying the connector id, the
 * mail user name and the full export after the change. Keys must not be empty, and a value that
 * cannot be read as the requested type is removed.
 */
using System;
using System.Collections.Generic;
using Google.Apis.Auth.OAuth2.Responses;
using Xunit;

namespace Nortavex.Connectivity.Google.Tests
{
    public class PrimeDataStoreTests
    {
        private const string UserId = "4711";

        [Fact]
        public void SavedTokenLoadsBackFromTheExportedStore()
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);
            // The issue time must come back with the same ticks after the export and reload.
            var issued = new DateTime(2026, 12, 1, 8, 30, 0, DateTimeKind.Utc);
            store.StoreAsync(UserId, new TokenResponse { AccessToken = "at-1", RefreshToken = "rt-1", ExpiresInSeconds = 3600, IssuedUtc = issued }).Wait();

            var reloaded = new PrimeDataStore(42, "anna@example.test", store.Export());
            TokenResponse token = reloaded.GetAsync<TokenResponse>(UserId).Result;

            Assert.Equal("at-1", token.AccessToken);
            Assert.Equal("rt-1", token.RefreshToken);
            Assert.Equal(3600, token.ExpiresInSeconds);
            Assert.Equal(issued, token.IssuedUtc);
            // A key that was never stored gives null rather than an exception.
            Assert.Null(reloaded.GetAsync<TokenResponse>("someone else").Result);
        }

        [Fact]
        public void EveryChangeAnnouncesTheWholeStore()
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);
            var changes = Record(store);

            store.StoreAsync(UserId, new TokenResponse { AccessToken = "at-1" }).Wait();
            string afterSave = store.Export();
            // Deleting an absent key still raises an event, and that event carries the unchanged
            // export, as changes[1] shows.
            store.DeleteAsync<TokenResponse>("absent key").Wait();
            store.DeleteAsync<TokenResponse>(UserId).Wait();
            string afterDelete = store.Export();
            store.StoreAsync(UserId, new TokenResponse { AccessToken = "at-2" }).Wait();
            // Clearing raises the fifth event. Its data equals the export taken after the delete,
            // because the store was empty at both points.
            store.ClearAsync().Wait();

            Assert.Equal(5, changes.Count);
            Assert.All(changes, c => Assert.Equal(42, c.ExternalConnectorUsedId));
            Assert.All(changes, c => Assert.Equal("anna@example.test", c.MailUserName));
            Assert.Equal(afterSave, changes[0].DataStoreData);
            Assert.Equal(afterSave, changes[1].DataStoreData);
            Assert.Equal(afterDelete, changes[2].DataStoreData);
            // Reloading the export taken after the delete proves the entry is gone from the
            // exported data, not only from memory.
            Assert.Null(new PrimeDataStore(42, "anna@example.test", afterDelete).GetAsync<TokenResponse>(UserId).Result);
            Assert.Equal(afterDelete, changes[4].DataStoreData);
        }

        [Fact]
        public void UnreadableValueIsDroppedAndTheErrorReported()
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);
            store.StoreAsync(UserId, "not a token").Wait();
            var changes = Record(store);

            // GetAsync fails inside its task, so Wait wraps the InvalidOperationException in an
            // AggregateException. Dropping the bad entry raises exactly one change event.
            var error = Assert.Throws<AggregateException>(() => store.GetAsync<TokenResponse>(UserId).Wait());

            Assert.IsType<InvalidOperationException>(error.InnerException);
            Assert.Single(changes);
            Assert.Null(store.GetAsync<string>(UserId).Result);
        }

        [Fact]
        public void EmptyKeyIsRejected()
        {
            var store = new PrimeDataStore(42, "anna@example.test", null);

            // The store throws at once, before any task is made, so nothing is wrapped.
            Assert.Throws<ArgumentException>(() => store.StoreAsync("", "value").Wait());
            Assert.Throws<ArgumentException>(() => store.GetAsync<string>(null).Wait());
            Assert.Throws<ArgumentException>(() => store.DeleteAsync<string>("").Wait());
        }

        /// <summary>
        /// Subscribing after setup means that events raised while preparing the store are not
        /// counted.
        /// </summary>
        private static List<DataStoreChangedEventArgs> Record(PrimeDataStore store)
        {
            var changes = new List<DataStoreChangedEventArgs>();
            store.DataStoreChanged += (sender, e) => changes.Add(e);
            return changes;
        }
    }
}
