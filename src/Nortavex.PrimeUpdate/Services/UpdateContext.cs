/*
 * Holds one portal login used to run an update: holding off and closing user sessions under an
 * optional maintenance lock, reading and importing items, restarting the server or background
 * service, and editing the web app path. The portal is created lazily on the first await of
 * portalLazy, which reads the portal configuration for the connection URL and logs in. A failed
 * login or a Close replaces portalLazy with a fresh lazy, so the next call logs in again. Blocking
 * portal calls run through Task.Run, often inside ExecuteAsSuperUser, and BeginUpdate returns the
 * lock id that EndUpdate needs to release the lock.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.SystemSolution;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using Portal = OblaTec.BW2Browser.Portal;
using Assembly = System.Reflection.Assembly;

namespace Nortavex.PrimeUpdate.Services
{
    using PortalValue = AsyncLazy<Portal>;

    internal class UpdateContext : IUpdateContext
    {
        /// <summary>
        /// Sets both the retry count in RestartServerWithRetry and the overall time budget in
        /// RestartServer.
        /// </summary>
        private const int MaxRestartAttempts = 5;
        private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

        private readonly PortalConnectionInfo portalConnection;
        private readonly IPortalConfigurationProvider portalConfigurationProvider;
        private readonly Lazy<Application> applicationLazy;

        /// <summary>
        /// Not readonly because it is replaced after a failed login and in Close.
        /// </summary>
        private PortalValue portalLazy;

        /// <summary>
        /// Keys are lowercase and are matched against the lowercased login error; messages with no
        /// key pass through unchanged.
        /// </summary>
        private readonly IDictionary<string, string> errorMessages = new Dictionary<string, string>
        {
            { "login failed: invalid password", Properties.Resources.LoginFailedInvalidPasswordText },
            { "login failed: unknown user", Properties.Resources.LoginFailedUnknownUserText },
        };
        /// <summary>
        /// One import service per context, created on first use and shared by all operations.
        /// </summary>
        private readonly Lazy<SolutionImportService> serviceLazy = new Lazy<SolutionImportService>(() => new SolutionImportService());

        public UpdateContext(PortalConnectionInfo portalConnection, IPortalConfigurationProvider portalConfigurationProvider)
        {
            this.portalConnection = portalConnection;
            this.portalConfigurationProvider = portalConfigurationProvider;
            applicationLazy = new Lazy<Application>(GetApplication);
            // Nothing connects here; the login happens on the first await.
            portalLazy = new PortalValue(async () => await GetPortal());

            trace.Information($"Created update context for portal url {portalConnection?.Url}");
        }

        /// <summary>
        /// Optionally takes a maintenance lock, waits up to the given seconds for users to leave,
        /// then closes any remaining sessions and returns the lock id, or null when no lock was
        /// taken.
        /// </summary>
        public async Task<string> BeginUpdate(int waitSecondsForUserToCloseSessions, bool withMaintenanceLock)
        {
            var portal = await portalLazy;
            var service = serviceLazy.Value;
            return await Task.Run(async () =>
             {
                 string maintenanceLockGuid = null;
                 try
                 {
                     if (withMaintenanceLock)
                     {
                         maintenanceLockGuid = service.CreateMaintenanceLock(portal);
                         trace.Information("Created maintenance lock");
                     }

                     var waiting = Stopwatch.StartNew();
                     // Checks every five seconds, e.g. a 30 second budget gives about six checks;
                     // a budget of zero or less skips waiting.
                     while (waiting.Elapsed.TotalSeconds < waitSecondsForUserToCloseSessions)
                     {
                         if (!service.GetActiveSessions(portal).Any())
                         {
                             break;
                         }
                         await Task.Delay(TimeSpan.FromSeconds(5));
                     }
                     waiting.Stop();

                     trace.Information($"Closed active sessions in [{waiting.Elapsed.TotalMilliseconds}] ms");

                     // Sessions still open are closed whether or not the wait ran out.
                     service.CloseActiveSessions(portal);
                     return maintenanceLockGuid;
                 }
                 catch (Exception ex)
                 {
                     trace.Error(ex, "Begin update failed");
                     // On failure the lock is removed only if it was created; a failed removal is
                     // logged and the original exception is rethrown.
                     if (maintenanceLockGuid != null)
                     {
                         try
                         {
                             service.DeleteMaintenanceLock(portal, maintenanceLockGuid);
                         }
                         catch (Exception deleteEx)
                         {
                             trace.Error(deleteEx, "Deleting maintenance lock failed");
                         }
                     }
                     throw;
                 }
             });
        }

        public async void Dispose()
        {
            // Logs out only when the lazy reports a created value; logout errors are ignored.
            if (!portalLazy.IsValueCreated)
            {
                return;
            }

            var portal = await portalLazy;
            await Task.Factory.StartNew(() =>
            {
                try
                {
                    portal.Application.Logout();
                }
                catch
                {
                    
                }
            });
        }

        public async Task EndUpdate(string maintenanceLockGuid)
        {
            // Null means BeginUpdate took no lock, so there is nothing to release.
            if (maintenanceLockGuid == null)
            {
                return;
            }

            var portal = await portalLazy;
            var service = serviceLazy.Value;
            await Task.Run(() => { service.DeleteMaintenanceLock(portal, maintenanceLockGuid); });
        }

        /// <summary>
        /// The first string in an exported item file is a JSON dictionary header;
        /// UpdateContextItem.Import skips the same string.
        /// </summary>
        public async Task<IDictionary<string, string>> GetFileHeader(string file)
        {
            var portal = await portalLazy;
            return await Task.Run(() =>
            {
                using (var reader = portal.GetExportedItemFileReader(file))
                {
                    return reader.ReadString().JsonDeserialize<Dictionary<string, string>>();
                }
            });
        }

        /// <summary>
        /// Opens the item as super user, read-only by default; the caller must dispose the result
        /// so the item is closed.
        /// </summary>
        public async Task<IUpdateContextItem> GetItem(string guid, bool isReadOnly = true)
        {
            var portal = await portalLazy;
            return await Task.Run(() =>
            {
                OblaTec.BW2Browser.BusinessObjects.BusinessItem item = null;
                portal.User.ExecuteAsSuperUser(() =>
                {
                    item = portal.OpenItem(guid,
                        isReadOnly
                            ? OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly
                            : OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
                });

                return new UpdateContextItem(item);
            });
        }

        public async Task<int> GetPendingSessionCount()
        {
            var portal = await portalLazy;
            var activeSessions = serviceLazy.Value.GetActiveSessions(portal);
            // A null session list counts as zero.
            return activeSessions?.Count() ?? 0;
        }

        public async Task<Version> GetPortalVersion()
        {
            var portal = await portalLazy;
            Version version = null;

            await Task.Run(() =>
            {
                portal.User.ExecuteAsSuperUser(() =>
                {
                    version = portal.GetPortalVersion();
                });
            });

            return version;
        }

        public async Task<string> GetUserName()
        {
            var portal = await portalLazy;
            return portal.User.Name;
        }

        public async Task<bool> HasPermission()
        {
            var portal = await portalLazy;
            // Only API users and portal administrators may run updates.
            return portal.User.IsAPIUser || portal.User.IsPortalAdministrator;
        }

        public async Task<bool> RestartServer(int waitSecondsForServerRestart)
        {
            var portal = await portalLazy;
            var service = serviceLazy.Value;

            var isRestarted = false;

            var restartTask = Task.Run(() => portal.User.ExecuteAsSuperUser(() =>
            {
                isRestarted = RestartServerWithRetry(portal, waitSecondsForServerRestart).GetAwaiter().GetResult();
            }));

            // The budget is the sum of the per-attempt timeouts wait*1 through wait*5, i.e.
            // wait*15; e.g. 10 seconds gives 150 seconds.
            var ct = new CancellationTokenSource(TimeSpan.FromSeconds(waitSecondsForServerRestart * MaxRestartAttempts * (MaxRestartAttempts + 1) / 2)).Token;
            while (!ct.IsCancellationRequested &&
                   !restartTask.IsCompleted)
            {
                await Task.Delay(2000);
            }

            // Surfaces the restart task's result or exception.
            await restartTask;
            return isRestarted;
        }

        public async Task<bool> RestartService(int waitSecondsForServiceRestart)
        {
            var portal = await portalLazy;
            var service = serviceLazy.Value;

            var serviceSession = await GetServiceActiveSession();

            // Session id 0 is the value GetServiceActiveSession returns when no row is found.
            if (serviceSession.sessionId == 0)
            {
                trace.Information("Service is not running");
            }
            else
            {
                trace.Information($"Service active session {serviceSession.sessionId}, started {serviceSession.sessionStart:yyyy-MM-dd-HH:mm:ss}, user {serviceSession.userCode}");
            }

            portal.User.ExecuteAsSuperUser(() =>
            {
                service.AddRestartServiceJob(portal);
            });

            var ct = new CancellationTokenSource(TimeSpan.FromSeconds(waitSecondsForServiceRestart)).Token;
            // Polls every two seconds; any change of session id counts as a restart, including a
            // session appearing where none existed.
            while (!ct.IsCancellationRequested)
            {
                await Task.Delay(2000);
                var serviceNewSession = await GetServiceActiveSession();
                if (serviceNewSession.sessionId != serviceSession.sessionId)
                {
                    trace.Information($"Service restarted. Active session {serviceNewSession.sessionId}, started {serviceNewSession.sessionStart:yyyy-MM-dd-HH:mm:ss}, user {serviceNewSession.userCode}");
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Finds the newest open session of a user allowed to automate, excluding this context's
        /// own user, or (0, MinValue, null) when there is none.
        /// </summary>
        private async Task<(long sessionId, DateTime sessionStart, string userCode)> GetServiceActiveSession()
        {
            var portal = await portalLazy;

            Table serviceActiveSessionsTable = portal.GetTable($@"SELECT TOP 1 Session_ID, Session_Start, User_Code
FROM tbw2Sessions
JOIN tbw2Users ON Session_User_ID = User_ID AND User_ID <> {portal.User.ID}
WHERE User_AllowAutomation = 1 AND Session_End IS NULL
ORDER BY Session_Start DESC");

            if (serviceActiveSessionsTable.RowCount == 0)
            {
                return (0, DateTime.MinValue, null);
            }

            return (serviceActiveSessionsTable.GetValueAsInt64(0, "Session_ID"),
                serviceActiveSessionsTable.GetValueAsDateTime(0, "Session_Start"),
                serviceActiveSessionsTable.GetValueAsString(0, "User_Code"));
        }

        public async Task ExportItems(string folderName, IEnumerable<string> guids)
        {
            var portal = await portalLazy;
            await Task.Run(() => portal.ExportItems(folderName, guids));
        }

        public async Task Close()
        {
            if (!portalLazy.IsValueCreated)
            {
                return;
            }

            var portal = await portalLazy;
            // The finally block resets the lazy even when logout throws, so the next call logs in
            // fresh.
            try
            {
                portal.Application.Logout();
            }
            finally
            {
                portalLazy = new PortalValue(async () => await GetPortal());
            }
        }

        /// <summary>
        /// Tries up to MaxRestartAttempts times and stops at the first success; attempt n waits
        /// n*wait seconds, and any exception, including the timeout, counts as a failed attempt.
        /// </summary>
        private async Task<bool> RestartServerWithRetry(Portal portal, int waitSecondsForServerRestart)
        {
            var attempt = 0;
            var service = serviceLazy.Value;
            var isRestarted = false;
            while (attempt < MaxRestartAttempts && !isRestarted)
            {
                attempt++;

                var cts = new CancellationTokenSource(TimeSpan.FromSeconds(waitSecondsForServerRestart * attempt));
                try
                {
                    isRestarted = await service.WaitForServerRestartAsync(portal, cts.Token);
                }
                catch
                {
                    isRestarted = false;
                }
            }

            return isRestarted;
        }

        private async Task<Portal> GetPortal()
        {
            try
            {
                var directoryPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                var portalConfiguration = await portalConfigurationProvider.GetPortalConfiguration(portalConnection.Url);
                // Uses the first portal in the configuration; First throws when the list is empty,
                // which lands in the catch below.
                var portalGuid = portalConfiguration.Portals.Items.First().Guid;
                return GetPortal(portalGuid.ToString(), portalConnection.User, portalConnection.Password,
                    portalConnection.CertificateSubject);
            }
            catch
            {
                // Replacing the lazy keeps a failed login from being cached, so the next await
                // retries.
                portalLazy = new PortalValue(async () => await GetPortal());
                throw;
            }
        }

        private Portal GetPortal(string portalGuid, string user, string password, string certificateSubject)
        {
            var application = applicationLazy.Value;
            // Login returns an error text on failure and an empty string on success.
            var loginErrorMessage = application.Login(portalGuid, user, password, string.Empty, certificateSubject);
            if (!string.IsNullOrEmpty(loginErrorMessage))
            {
                try
                {
                    // Logout errors are ignored so that the login error is the one that surfaces.
                    application.Logout();
                }
                catch
                {

                }

                if (errorMessages.TryGetValue(loginErrorMessage.ToLowerInvariant(), out var errorMessage))
                {
                    loginErrorMessage = errorMessage;
                }

                throw new UpdatingException(loginErrorMessage, UpdatingExceptionLevel.Critical);
            }
            // Opens the portal's own item as the start item before handing the portal out.
            application.StartItem = application.OpenItem(application.Portal.GUID);
            return application.Portal;
        }

        /// <summary>
        /// Created once through applicationLazy and reused for every login, including logins after
        /// Close.
        /// </summary>
        private Application GetApplication()
        {
            var path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            return new Application(path, path)
            {
                Interactive = false
            };
        }

        public async Task<WebApp> GetWebApplication()
        {
            var portal = await portalLazy;
            var table = portal.GetTable("SELECT * FROM tbw2WebApps");
            // Values are cast directly, so the column types must be int and string as written.
            return new WebApp
            {
                Id = (int)table.GetValue("WebApp_ID"),
                Name = (string)table.GetValue("WebApp_Name"),
                ServerName = (string)table.GetValue("WebApp_ServerName"),
                Path = (string)table.GetValue("WebApp_Path"),
                Pool = (string)table.GetValue("WebApp_Pool"),
                Root = (string)table.GetValue("WebApp_Root")
            };
        }

        public async Task UpdateWebApplicationPath(string newAppDir, int webAppId)
        {
            trace.Information($"Update IIS {webAppId} to {newAppDir}");

            var portal = await portalLazy;

            // One UPDATE in a transaction that is committed when the script executes; webAppId is
            // passed before newAppDir, matching @1 and @2.
            using (var dbScript = portal.Application.CreateDBScript())
            {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();
                dbScript.AddSQL("UPDATE tbw2WebApps SET WebApp_Path = @2 WHERE WebApp_Id = @1", webAppId, newAppDir);
                dbScript.Execute();
            }
        }
    }
}
