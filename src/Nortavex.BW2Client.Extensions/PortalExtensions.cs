using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;
using Nortavex.BW2Client.Extensions.Authentication;
using System.Collections;

namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Portal class extensions.
    /// </summary>
    public static class PortalExtensions
	{

        #region Constants

        /// <summary>
        /// Id of interactive context.
        /// </summary>
        private const string InteractiveContextItemGuid = "32fe57cc-0674-46c2-bd90-b106723e7b21";

        #endregion

        /// <summary>
        /// Tries to get <see cref="Table"/> by specified sql string in a new thread.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sql">SQL string.</param>
        /// <returns>Task to get table.</returns>
        public static async Task<Table> GetTableAsync(this Portal source, string sql)
        {
            // Passes CancellationToken.None, so this call cannot be cancelled; use the dictionary
            // overloads to pass a token.
            return await GetTableNoCacheUpdateAsync(source, sql, CancellationToken.None);
        }

        /// <summary>
        /// Kept out of line so the null check stays its own frame; every async fetch in this class
        /// goes through it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static async Task<Table> GetTableNoCacheUpdateAsync(Portal portal, string sql, CancellationToken cancelToken)
        {
            // The portal null check runs inside the async method, so the caller sees the exception
            // when awaiting the task, not at the call.
            if (portal == null)
                throw new ArgumentNullException("portal");

            return await portal.GetTableNoCacheUpdateAsync(sql, cancelToken);
        }

        /// <summary>
        /// Tries to get table by specified sql string asynchronously.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sqls">SQL strings with keys.</param>
        /// <returns>Tables.</returns>
        public static async Task<IDictionary<string, Table>> GetTablesAsync(this Portal source, 
            IDictionary<string, string> sqls)
        {
            return await GetTablesAsync(source, sqls, default(CancellationToken));
        }

        /// <summary>
        /// Tries to get table by specified sql string asynchronously.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sqls">SQL strings with keys.</param>
        /// <param name="cancelToken">Cancellation token.</param>
        /// <returns>Tables.</returns>
        public static async Task<IDictionary<string, Table>> GetTablesAsync(this Portal source,
            IDictionary<string, string> sqls, CancellationToken cancelToken)
        {
            // All queries start at once and run concurrently; if any fails, WhenAll faults and no
            // partial dictionary is returned.
            var tables = await Task.WhenAll(sqls.Select(async i =>
            {
                Table value = await GetTableNoCacheUpdateAsync(source, i.Value, cancelToken);
                return new { Key = i.Key, Value = value };
            }));

            // ToDictionary throws on duplicate keys, but the keys come from a dictionary and are
            // already unique.
            return await Task.FromResult(tables.ToDictionary(i => i.Key, i => i.Value));
        }

        /// <summary>
        /// Get tables by list of sql strings.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sqls">Dictionary of Sql strings</param>
        /// <returns>Sql strings dictionary</returns>
        public static IDictionary<string, Table> GetTables(this Portal source, Dictionary<string, string> sqls)
        {
            // Keys and SQL strings are split into two parallel lists so the batch result can be
            // matched back by position.
            var keys = new List<string>();
            var sqlsValues = new List<string>();
            
            foreach (var sql in sqls)
            {
                keys.Add(sql.Key);
                sqlsValues.Add(sql.Value);
            }

            // The result array is assumed to be in the same order as the SQL array passed in.
            var tables = source.GetTablesNoCacheUpdate(sqlsValues.ToArray());
            var result = new Dictionary<string, Table>();
            foreach (var key in keys)
            {
                // IndexOf makes this loop quadratic in the number of queries; the positions still
                // match because keys are unique.
                result.Add(key, tables[keys.IndexOf(key)]);
            }
            
            return result;
        }

        /// <summary>
        /// Tries to get table rows enumerator by specified sql string asynchronously.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sqls">SQL strings with keys.</param>
        /// <returns>Table rows.</returns>
        public static async Task<IDictionary<string, IEnumerable<ITableRow>>> GetTableRowsAsync(this Portal source,
            IDictionary<string, string> sqls)
        {
            return await GetTableRowsAsync(source, sqls, default(CancellationToken));
        }

        /// <summary>
        /// Tries to get table rows enumerator by specified sql string asynchronously.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sqls">SQL strings with keys.</param>
        /// <param name="cancelToken">Cancellation token.</param>
        /// <returns>Table rows.</returns>
        public static async Task<IDictionary<string, IEnumerable<ITableRow>>> GetTableRowsAsync(this Portal source,
            IDictionary<string, string> sqls, CancellationToken cancelToken)
        {
            var tables = await Task.WhenAll(sqls.Select(async i =>
            {
                Table value = await GetTableNoCacheUpdateAsync(source, i.Value, cancelToken);
                return new { Key = i.Key, Value = value };
            }));

            // Rows are produced from the tables fetched above; the tables themselves are not
            // returned.
            return await Task.FromResult(tables.ToDictionary(i => i.Key, 
                i => DataTableProviderHelper.GetTableRows(i.Value)));
        }

        /// <summary>
        /// Export business items and their business solutions.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="directoryPath">Directory where items would be exported.</param>
        /// <param name="guids">Business item guids.</param>
        public static void ExportItems(this Portal source, string directoryPath, IEnumerable<string> guids)
        {
            if (source == null)
                throw new ArgumentNullException("source");

            // Caches each solution's upload version so every solution is opened only once per
            // export, even when many items share it.
            var exportSolutionVersion = new Dictionary<string, string>();
            // Index prefix keeps folder names unique and in input order, for example "0_<guid>",
            // "1_<guid>".
            var i = 0;
            foreach (var guid in guids)
            {
                BusinessItem businessItem = null;
                try
                {
                    businessItem = source.OpenItem(guid);
                    // Prefers the item's own BusinessSolution_Guid property and falls back to the
                    // solution it belongs to when that property is empty or missing.
                    var solutionGuid = businessItem.FindProperties("BusinessSolution_Guid").FirstOrDefault()?.ValueAsString;
                    if (solutionGuid.IsEmpty())
                        solutionGuid = businessItem.BusinessSolution.GUID;

                    if (!exportSolutionVersion.TryGetValue(solutionGuid, out var solutionVersion))
                    {
                        BusinessItem solutionItem = null;
                        try
                        {
                            solutionItem = source.OpenItem(solutionGuid);
                            // An exception here skips the Add, so a failed solution is tried again
                            // for the next item that uses it.
                            solutionVersion = solutionItem.Properties["UploadVersion"].ValueAsString;
                            exportSolutionVersion.Add(solutionGuid, solutionVersion);
                        }
                        finally
                        {
                            if (solutionItem != null && !solutionItem.IsClosed)
                                solutionItem.Close();
                        }
                    }

                    // These parameters are serialized as JSON and handed to the export so it
                    // records which portal and solution version the item came from.
                    var exportParameters = JSONHelper.JsonSerialize(new Dictionary<string, string>
                    {
                        {"PortalGuid", source.GUID},
                        {"ItemGuid", businessItem.GUID},
                        {"SolutionGuid", solutionGuid},
                        {"SolutionVersion", solutionVersion}
                    });
                    var exportPath = Path.Combine(directoryPath, $"{i}_{guid}");
                    // The target directory is created on demand before the first export.
                    if (!Directory.Exists(directoryPath))
                        Directory.CreateDirectory(directoryPath);

                    businessItem.Export(exportPath, exportParameters);
                }
                finally
                {
                    // The item is closed even when export fails, but the exception still ends the
                    // loop and later guids are not exported.
                    if (businessItem != null && !businessItem.IsClosed)
                        businessItem.Close();
                }

                i++;
            }
        }

        /// <summary>
        /// The portal version is taken as the highest current version of these solutions.
        /// </summary>
        private static readonly string[] PrimeStandardSolutions = {
            "3042c810-6a0a-4aa6-ac7a-eeee4671df8c",
            "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7",
            "84b83813-8ebc-402d-b4aa-d9e232c8b588"
        };

        /// <summary>
        /// Gets the current version of connected Portal.
        /// </summary>
        /// <param name="source"><see cref="Portal"/></param>
        /// <returns>Portal version.</returns>
        public static Version GetPortalVersion(this Portal source)
        {
            // Each solution is opened in turn; if any of them cannot be opened or parsed, the
            // exception propagates.
            return PrimeStandardSolutions
                .Select(guid => source.GetSolutionVersion(guid))
                .ToList()
                .Max();
        }

        /// <summary>
        /// Gets the current version of the given Business solution.
        /// </summary>
        /// <param name="source"><see cref="Portal"/></param>
        /// <param name="guid">Solution guid</param>
        /// <returns>current version of the given Business solution.</returns>
        public static Version GetSolutionVersion(this Portal source, string guid)
        {
            Version ver = null;
            BusinessItem businessSolutionItem = source.OpenItem(guid);
            try
            {
                var versionTextValue = businessSolutionItem.Properties["CurrentVersion"].ValueAsString;
                
                // the version text may carry further dot-separated parts after the revision;
                // only the first four parts are used.

                var solutionVersionTextInformationParts = versionTextValue.Split('.');
                if (solutionVersionTextInformationParts.Length > 4)
                    versionTextValue = string.Join(".", solutionVersionTextInformationParts.Take(4));

                ver = new Version(versionTextValue);
            }
            finally
            {
                // Closes the solution item even when parsing fails, then the exception propagates.
                businessSolutionItem?.Close();
            }

            return ver;
        }

        /// <summary>
        /// Authenticates user.
        /// </summary>
        /// <param name="source"><see cref="Portal"/></param>
        /// <param name="userName">Username.</param>
        /// <param name="passwordHash">Password hash.</param>
        /// <returns>User id.</returns>
        public static long Authenticate(this Portal source, string userName, string passwordHash)
        {
            // Request sends the message; UserId is read only after it returns.
            var authenticateMessage = new AuthenticateMessage(source, userName, passwordHash);
            authenticateMessage.Request();
            return authenticateMessage.UserId;
        }

        /// <summary>
        /// Replaces placeholders in sql string with interactive context values.
        /// </summary>
        /// <param name="source">Portal object to operate with.</param>
        /// <param name="sql">Sql string</param>
        /// <param name="isSQLConform">Indicates whether the resulting SQL should be SQL-conform.</param>
        /// <param name="replacements">Predefined placeholder/value pairs.</param>
        /// <returns>Formated SQL string.</returns>
        public static string ReplaceSQL(this Portal source, string sql, bool isSQLConform = false,
            IDictionary replacements = null)
        {
            // The shared interactive context item supplies the values that replace the
            // placeholders.
            return GetInteractiveContextItem(source).ReplaceSQL(sql, isSQLConform, replacements);
        }

        /// <summary>
        /// Creates interactive of specified type that can use interactive context.
        /// </summary>
        /// <param name="source"><see cref="Portal"/></param>
        /// <typeparam name="T">Concreate interactive class.</typeparam>
        /// <returns>Interactive with interactive context.</returns>
        public static T GetInteractive<T>(this Portal source) where T : IInteractive
        {
            // The instance is resolved from the container and bound to the shared interactive
            // context before it is returned.
            var result = ContainerFactory.GetItem<T>();
            result.Init(GetInteractiveContextItem(source));
            return result;
        }

        /// <summary>
        /// Gets interactive context item.
        /// </summary>
        /// <param name="source"><see cref="Portal"/></param>
        /// <returns>Business item.</returns>
        private static BusinessItem GetInteractiveContextItem(Portal source)
        {
            BusinessItem interactiveContextItem;
            // One context item is cached per process and is not tied to a portal; later calls
            // reuse the item made by the first portal.
            if (!businessItems.TryGetValue(InteractiveContextItemGuid, out interactiveContextItem))
            {
                interactiveContextItem = source.CreateItem(InteractiveContextItemGuid);
                // If two threads create the item at the same time, the old entry is closed and
                // replaced, so the other thread may hold a closed item.
                businessItems.AddOrUpdate(InteractiveContextItemGuid, interactiveContextItem, (k, old) =>
                {
                    old.Close();
                    return interactiveContextItem;
                });
            }
            return interactiveContextItem;
        }

        /// <summary>
        /// Disctionary that contains business items.
        /// </summary>
        private static readonly ConcurrentDictionary<string, BusinessItem> businessItems =
            new ConcurrentDictionary<string, BusinessItem>();

    }
}
