/*
 * Keeps a job view current by handing CheckChanges and a one-second delay to RunOnTimer under a
 * cancellation token. Each tick first asks the view whether refreshing is possible. If more than
 * 15 seconds have passed since the last full reload, it reloads everything. Otherwise it
 * invalidates up to 20 active entries whose scheduled time has passed and reloads only those. The
 * service talks to the view only through IJobMonitorView. Start begins the ticks, and Dispose
 * cancels the token.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Monitor
{
    public class JobMonitorRefreshService : IDisposable
    {
        public interface IJobEntry
        {
            long Id { get; }
            long StatusId { get; }
            DateTime ScheduledDate { get; }
        }

        public interface IJobMonitorView
        {
            bool IsRefreshSupported();

            void InvalidateEntry(IJobEntry jobEntry);
            void ReloadAllEntries();
            void ReloadInvalidatedEntries();
            IEnumerable<IJobEntry> GetAllEntries();
        }

        /// <summary>
        /// Caps invalidations per tick; overdue entries beyond the first 20 wait for a later tick
        /// or the next full reload.
        /// </summary>
        private const int MaxJobEntriesToRefresh = 20;
        private static readonly TraceSource trace = new TraceSource("Client.JobMonitor");

        private static readonly TimeSpan WaitDelaySeconds = TimeSpan.FromSeconds(1);

        private static readonly TimeSpan WaitFullRefreshSeconds = TimeSpan.FromSeconds(15);

        /// <summary>
        /// Between full reloads, only running, scheduled and pending entries are refreshed.
        /// </summary>
        private static readonly HashSet<long> JobEntryActiveStatusIds = new HashSet<long>(new[]
        {
            Jobs.Dimensions.JobEntryStatusRunning.Id,
            Jobs.Dimensions.JobEntryStatusScheduled.Id,
            Jobs.Dimensions.JobEntryStatusPending.Id
        });

        /// <summary>
        /// Starts at DateTime.MinValue, so the first tick always performs a full reload.
        /// </summary>
        private DateTime lastFullRefresh;
        private CancellationTokenSource refreshCancellationTokenSource;

        private readonly IJobMonitorView jobEntryControl;

        public JobMonitorRefreshService(IJobMonitorView jobEntryControl)
        {
            this.jobEntryControl = jobEntryControl;
        }

        public void Start()
        {
            refreshCancellationTokenSource = new CancellationTokenSource();
            Task.Factory.StartNew(() =>
            {
                Nortavex.BW2Client.Extensions.TaskExtensions.RunOnTimer(CheckChanges, WaitDelaySeconds, refreshCancellationTokenSource.Token);
            });
        }

        /// <summary>
        /// Only cancels the token; calling it before Start does nothing.
        /// </summary>
        public void Dispose()
        {
            if (refreshCancellationTokenSource != null)
            {
                refreshCancellationTokenSource.Cancel();
            }
        }

        private void CheckChanges()
        {
            try
            {
                if (!jobEntryControl.IsRefreshSupported())
                {
                    return;
                }

                var now = DateTime.Now;
                // For example, with lastFullRefresh at 10:00:00, a tick at 10:00:16 reloads
                // everything and resets the mark, while a tick at 10:00:10 goes to the per-entry
                // refresh.
                if (now - lastFullRefresh > WaitFullRefreshSeconds)
                {
                    lastFullRefresh = now;
                    jobEntryControl.ReloadAllEntries();
                    return;
                }
                RefreshJobEntriesByStatus(now);
            }
            catch (Exception e)
            {
                // The exception is logged and not rethrown, so no exception leaves CheckChanges.
                trace.Error1(e, "Job monitor refresh failed");
            }
        }

        private void RefreshJobEntriesByStatus(DateTime now)
        {
            var count = 0;
            foreach (var jobEntry in jobEntryControl.GetAllEntries())
            {
                if (JobEntryNeedsRefresh(jobEntry.StatusId, jobEntry.ScheduledDate, now))
                {
                    jobEntryControl.InvalidateEntry(jobEntry);
                    ++count;
                    if (count >= MaxJobEntriesToRefresh)
                    {
                        break;
                    }
                }
            }

            // The view reloads invalidated rows only when at least one entry was invalidated.
            if (count > 0)
            {
                jobEntryControl.ReloadInvalidatedEntries();
            }
        }

        private bool JobEntryNeedsRefresh(long statusId, DateTime scheduledDate, DateTime now)
        {
            if (!JobEntryActiveStatusIds.Contains(statusId))
            {
                return false;
            }

            // Active entries are refreshed only once their scheduled time is past; future ones
            // wait for a full reload.
            return scheduledDate < now;
        }
    }
}
