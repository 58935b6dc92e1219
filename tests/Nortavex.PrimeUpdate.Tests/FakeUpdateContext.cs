/*
 * Implements IUpdateContext for the update service tests. Lookups answer from dictionaries the
 * test fills, and the Permission, PendingSessions and two restart switches set the answers of the
 * checks. Calls that begin or end an update, restart, fetch items or touch the web application
 * append one line to Log, while the pure queries (permission, user name, session count, file
 * header) do not, which is why a refused update leaves Log empty. FakeItem instances are built
 * with this same Log list, so context and item calls form one shared sequence that tests compare
 * against an expected order.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Nortavex.PrimeUpdate.Services;

namespace Nortavex.PrimeUpdate.Tests
{
    /// <summary>
    /// A portal for the update services: items and file headers are given by the test, and every
    /// call is written to Log.
    /// </summary>
    internal sealed class FakeUpdateContext : IUpdateContext
    {
        /// <summary>
        /// Entries read like "BeginUpdate 30 lock" or "Import A file"; tests filter, slice and
        /// compare this list literally, so changing an entry's wording breaks their expected
        /// sequences.
        /// </summary>
        public List<string> Log { get; } = new List<string>();

        /// <summary>
        /// Keyed by guid; GetItem answers null for a missing key rather than throwing, so a header
        /// may name an item that was never added.
        /// </summary>
        public Dictionary<string, FakeItem> Items { get; } = new Dictionary<string, FakeItem>();

        /// <summary>
        /// Read through the dictionary indexer in GetFileHeader, so asking for a file with no entry
        /// raises KeyNotFoundException.
        /// </summary>
        public Dictionary<string, IDictionary<string, string>> Headers { get; } = new Dictionary<string, IDictionary<string, string>>();

        /// <summary>
        /// The defaults let an update pass (permission granted, no open sessions, both restarts
        /// succeed); each test flips one of them to drive a failure path.
        /// </summary>
        public bool Permission { get; set; } = true;

        public int PendingSessions { get; set; }

        public bool ServerRestarts { get; set; } = true;

        public bool ServiceRestarts { get; set; } = true;

        public WebApp WebApplication { get; set; }

        public Task<IUpdateContextItem> GetItem(string guid, bool isReadOnly = true)
        {
            // The read or write mode is logged too, and a missing guid yields null.
            Log.Add($"GetItem {guid} {(isReadOnly ? "read" : "write")}");
            return Task.FromResult<IUpdateContextItem>(Items.TryGetValue(guid, out var item) ? item : null);
        }

        public Task<IDictionary<string, string>> GetFileHeader(string file) => Task.FromResult(Headers[file]);

        public Task<bool> RestartServer(int waitSecondsForServerRestart)
        {
            Log.Add($"RestartServer {waitSecondsForServerRestart}");
            return Task.FromResult(ServerRestarts);
        }

        public Task<bool> RestartService(int waitSecondsForServiceRestart)
        {
            Log.Add($"RestartService {waitSecondsForServiceRestart}");
            return Task.FromResult(ServiceRestarts);
        }

        public Task<bool> HasPermission() => Task.FromResult(Permission);

        /// <summary>
        /// A fixed user name, which the permission refusal message is checked to contain.
        /// </summary>
        public Task<string> GetUserName() => Task.FromResult("anna");

        public Task<int> GetPendingSessionCount() => Task.FromResult(PendingSessions);

        public Task<string> BeginUpdate(int waitSecondsForUserToCloseSessions, bool withMaintenanceLock)
        {
            Log.Add($"BeginUpdate {waitSecondsForUserToCloseSessions} {(withMaintenanceLock ? "lock" : "nolock")}");
            // Hands back the fixed lock id "lock-1" only when a lock is asked for and null
            // otherwise; tests then expect that id in the logged EndUpdate line.
            return Task.FromResult(withMaintenanceLock ? "lock-1" : null);
        }

        public Task EndUpdate(string maintenanceLockGuid)
        {
            Log.Add($"EndUpdate {maintenanceLockGuid}");
            return Task.CompletedTask;
        }

        /// <summary>
        /// Any test path that reaches this or ExportItems fails with NotSupportedException.
        /// </summary>
        public Task<Version> GetPortalVersion() => throw new NotSupportedException();

        public Task ExportItems(string folderName, IEnumerable<string> guids) => throw new NotSupportedException();

        public Task Close() => Task.CompletedTask;

        public Task<WebApp> GetWebApplication()
        {
            Log.Add("GetWebApplication");
            return Task.FromResult(WebApplication);
        }

        public Task UpdateWebApplicationPath(string path, int webAppId)
        {
            Log.Add($"UpdateWebApplicationPath {path} {webAppId}");
            return Task.CompletedTask;
        }

        public void Dispose()
        {
        }

        /// <summary>A portal item whose calls go to the context's Log under its name.</summary>
        internal sealed class FakeItem : IUpdateContextItem
        {
            private readonly string name;
            private readonly List<string> log;

            /// <summary>
            /// Pass the context's Log here so the item's entries interleave with the context's in
            /// one order.
            /// </summary>
            public FakeItem(string name, List<string> log)
            {
                this.name = name;
                this.log = log;
            }

            public Dictionary<string, object> Properties { get; } = new Dictionary<string, object>();

            /// <summary>
            /// Reads and writes go straight to Properties, so reading a name that was never set
            /// throws KeyNotFoundException.
            /// </summary>
            public object this[string propertyName]
            {
                get => Properties[propertyName];
                set => Properties[propertyName] = value;
            }

            public Task Save()
            {
                log.Add($"Save {name}");
                return Task.CompletedTask;
            }

            public Task Import(string file)
            {
                log.Add($"Import {name} {file}");
                return Task.CompletedTask;
            }

            public Task Export(string folderName)
            {
                log.Add($"Export {name}");
                return Task.CompletedTask;
            }

            public void Dispose()
            {
                // Logged so tests can check that each solution item is released, and when relative
                // to EndUpdate.
                log.Add($"Dispose {name}");
            }
        }
    }
}
