/*
 * Shared helpers for repositories that persist sync states. One asserts that an export state is
 * complete and may be saved. The other skips a save when the state has moved too little since the
 * last one, by item versions or by time. Portal returns the current portal instance on every
 * access.
 */
using System;
using JetBrains.Annotations;
using System.Diagnostics;
using OblaTec.BW2Browser;
using Nortavex.Connector.Portal.Models;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connector.Portal.Repositories
{
    public abstract class SyncStateRepository
    {
        [NotNull]
        protected OblaTec.BW2Browser.Portal Portal
        {
            get
            {
                return OblaTec.BW2Browser.Portal.CurrentInstance;
            }
        }

        /// <summary>
        /// Each failed precondition throws InvalidOperationException: AbortSave must not have been
        /// called, the next version must be positive, and the next date must have been set.
        /// </summary>
        protected void AssertCanSaveExportSyncState([NotNull] ExportSyncState syncState)
        {
            if (!syncState.CanSave)
            {
                throw new InvalidOperationException($"Export sync state [{syncState}] for user settings [{syncState.UserSettingsId}] cannot be saved");
            }

            if (syncState.NextItemVersion <= 0)
            {
                throw new InvalidOperationException($"Export sync state for user settings [{syncState.UserSettingsId}] has 0 item version");
            }

            // A default DateTime means NextSyncDate was never assigned.
            if (syncState.NextSyncDate == default(DateTime))
            {
                throw new InvalidOperationException($"Export sync state for user [{syncState.UserSettingsId}] has no next date");
            }
        }

        protected const int MinItemVersionDistanceForSave = 100;
        protected const int MinMinutesDistanceForSave = 15;

        /// <summary>
        /// Saving goes ahead only when both thresholds are met. With a previous version of 1000, a
        /// next version of 1099 is skipped. With a next version of 1100, a previous date of 10:00
        /// and a next date of 10:14 are skipped, while 10:15 returns false and the state is saved.
        /// </summary>
        protected bool SkipSaveExportSyncState(ExportSyncState syncState, TraceSource trace)
        {
            if (syncState.NextItemVersion - syncState.PreviousItemVersion < MinItemVersionDistanceForSave)
            {
                trace.Verbose("Skipping save of export sync state due to small difference between item versions [{0}] and [{1}] for user [{2}].", syncState.NextItemVersion, syncState.PreviousItemVersion, syncState.UserSettingsId);
                return true;
            }

            if (syncState.PreviousSyncDate.AddMinutes(MinMinutesDistanceForSave) > syncState.NextSyncDate)
            {
                // The arguments are logged as the next date first, then the previous date.
                trace.Verbose("Skipping save of export sync state due to small time since the last save [{0:yyyy-MM-dd HH:mm:ss}] and [{1:yyyy-MM-dd HH:mm:ss}] for user [{2}].", syncState.NextSyncDate, syncState.PreviousSyncDate, syncState.UserSettingsId);
                return true;
            }

            return false;
        }
    }
}
