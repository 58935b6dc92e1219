/*
 * Runs an update as a fixed sequence: validate, BeginUpdate, the subclass's DoUpdate, EndUpdate,
 * then optional server and service restarts. Subclasses supply DoUpdate and can extend Validate or
 * turn off the maintenance lock. Update failures and server-restart failures are rethrown as
 * Critical UpdatingExceptions, while service-restart failures are only traced.
 */
using System;
using System.Threading.Tasks;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using System.Diagnostics;

namespace Nortavex.PrimeUpdate.Services
{
    internal abstract class UpdateService<TUpdateData> : IUpdateService<TUpdateData> where TUpdateData : UpdateDataInfo
    {
        protected static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

        protected IUpdateContext Context { get; }
        /// <summary>
        /// Passed to BeginUpdate; subclasses override it to run without a maintenance lock.
        /// </summary>
        protected virtual bool ShouldCreateMaintenanceLock => true;

        public UpdateService(IUpdateContext context)
        {
            Context = context;
        }

        /// <summary>
        /// If DoUpdate throws, the exception propagates after EndUpdate, so no restart is
        /// attempted.
        /// </summary>
        public async Task Update(TUpdateData data)
        {
            await Validate(data);

            var maintenanceLockGuid = await Context.BeginUpdate(data.WaitSecondsForUserToCloseSessions, ShouldCreateMaintenanceLock);

            try
            {
                await DoUpdate(data);
            }
            catch (Exception e)
            {
                trace.Error(e, "Update failed");
                // Every exception, even a NonCritical UpdatingException, is replaced by a Critical
                // one that keeps only the message.
                throw new UpdatingException(e.Message, UpdatingExceptionLevel.Critical);
            }
            finally
            {
                // Runs whether DoUpdate succeeds or fails, so each successful BeginUpdate is
                // always paired with EndUpdate.
                await Context.EndUpdate(maintenanceLockGuid);
            }

            try
            {
                // A value of zero or below skips the restart; a false result from RestartServer is
                // turned into a Critical failure.
                if (data.WaitSecondsForServerRestart > 0)
                {
                    trace.Information($"Restarting server [{GetType().Name}]....");

                    if (!await Context.RestartServer(data.WaitSecondsForServerRestart))
                    {
                        throw new Exception($"Server cannot be restarted in {data.WaitSecondsForServerRestart} seconds");
                    }
                }
            }
            catch (Exception e)
            {
                trace.Error(e, $"Failed to restart server [{GetType().Name}]");
                throw new UpdatingException($"Failed to restart server [{GetType().Name}]: {e.Message}. Increate server time out and try again", UpdatingExceptionLevel.Critical);
            }

            try
            {
                // Unlike the server restart, a failed or timed-out service restart is only traced
                // and does not fail the update.
                if (data.WaitSecondsForServiceRestart > 0)
                {
                    trace.Information($"Restarting service [{GetType().Name}]....");

                    if (!await Context.RestartService(data.WaitSecondsForServiceRestart))
                    {
                        trace.Error($"Service cannot be restarted [{GetType().Name}] in {data.WaitSecondsForServiceRestart} seconds");
                    }
                }
            }
            catch (Exception e)
            {
                trace.Error(e, $"Failed to restart service [{GetType().Name}]");
            }
        }

        /// <summary>
        /// Checks run in order: null data, then permission, then open sessions, and the first
        /// failing check throws.
        /// </summary>
        protected virtual async Task Validate(TUpdateData data)
        {
            if (data == null)
            {
                throw new ArgumentNullException(nameof(data));
            }
            
            if (!await Context.HasPermission())
            {
                var userName = await Context.GetUserName();
                throw new UpdatingException($"User {userName} is not authorized to perform maintenance operations", UpdatingExceptionLevel.Critical);
            }

            // When sessions are not to be closed, any pending session cancels the update; when
            // they are, this check is skipped.
            if (!data.IsCloseUserSessions)
            {
                int pendingSessionCount = await Context.GetPendingSessionCount();
                if (pendingSessionCount > 0)
                {
                    throw new UpdatingException(
                        $"Cancelling update due to open user sessions. Number of sessions: {pendingSessionCount}",
                        UpdatingExceptionLevel.Critical
                    );
                }
            }
        }

        protected abstract Task DoUpdate(TUpdateData data);
    }
}
