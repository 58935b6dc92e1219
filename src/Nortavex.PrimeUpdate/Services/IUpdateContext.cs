/*
 * Abstracts the system that updates run against: item and file-header access, permission and
 * session checks, the BeginUpdate/EndUpdate bracket, restarts, exports and web-app details. Both
 * the context and the items it returns are disposable.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate.Services
{
    public interface IUpdateContext : IDisposable
    {
        Task<IUpdateContextItem> GetItem(string guid, bool isReadOnly = true);

        Task<IDictionary<string, string>> GetFileHeader(string file);

        Task<bool> RestartServer(int waitSecondsForServerRestart);

        Task<bool> RestartService(int waitSecondsForServiceRestart);

        Task<bool> HasPermission();

        Task<string> GetUserName();

        Task<int> GetPendingSessionCount();

        /// <summary>
        /// Returns a lock GUID that UpdateService passes back unchanged to EndUpdate.
        /// </summary>
        Task<string> BeginUpdate(int waitSecondsForUserToCloseSessions, bool withMaintenanceLock);

        Task EndUpdate(string maintenanceLockGuid);

        Task<Version> GetPortalVersion();

        Task ExportItems(string folderName, IEnumerable<string> guids);

        Task Close();

        Task<WebApp> GetWebApplication();


        Task UpdateWebApplicationPath(string path, int webAppId);
    }
}
