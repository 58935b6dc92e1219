/*
 * A job list form that hosts the "TreeGridSearchResult" tree grid and serves as the view for
 * JobMonitorRefreshService. Layout looks up the grid unless the form is entering edit mode. Layout
 * completion starts the refresh service only when a grid was found, and a close that is not
 * cancelled disposes the service to stop its timer. The explicit interface methods translate the
 * service's requests into grid row invalidation, partial validation or full data reload.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex.Diagnostics.Extensions;
using static Nortavex.Business.Job.Monitor.JobMonitorRefreshService;

namespace Nortavex.Business.Job.Monitor
{
    public class JobEngineMonitor : BusinessSuiteBase, JobMonitorRefreshService.IJobMonitorView
    {
        private static readonly TraceSource trace = new TraceSource("Client.JobMonitor");

        private TreeGrid jobsGrid;
        private JobMonitorRefreshService refreshService;

        protected override void OnLayout()
        {
            base.OnLayout();

            // In edit mode jobsGrid stays null, so OnLayoutComplete never creates a refresh
            // service.
            if (EnteringEditmode)
            {
                return;
            }

            jobsGrid = Host["TreeGridSearchResult"] as TreeGrid;
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            // Without a grid no service or timer is created, so refreshService stays null and
            // OnClose has nothing to dispose.
            if (jobsGrid == null)
            {
                return;
            }


            refreshService = new JobMonitorRefreshService(this);
            refreshService.Start();
        }

        protected override void OnClose(ref bool cancel)
        {
            base.OnClose(ref cancel);

            // Disposing only when the close was not vetoed keeps the refresh running on a form
            // that stays open.
            if (!cancel && refreshService != null)
            {
                refreshService.Dispose(); 
            }
        }

        /// <summary>
        /// Checked by the service at the start of each tick; returning false once the form is
        /// closed, the host is gone or the grid is missing or disposed turns the tick into a no-op.
        /// </summary>
        bool JobMonitorRefreshService.IJobMonitorView.IsRefreshSupported()
        {
            if (IsClosed || Host == null || jobsGrid == null || jobsGrid.Disposed)
            {
                return false;
            }
            return true;
        }

        void JobMonitorRefreshService.IJobMonitorView.ReloadAllEntries()
        {
            jobsGrid.RefreshData();
        }

        void JobMonitorRefreshService.IJobMonitorView.InvalidateEntry(JobMonitorRefreshService.IJobEntry jobEntry)
        {
            jobsGrid.InvalidateRow(jobEntry.Id);
        }

        void JobMonitorRefreshService.IJobMonitorView.ReloadInvalidatedEntries()
        {
            jobsGrid.ValidateDataSE();
        }

        /// <summary>
        /// Lazily yields each row's id, status and scheduled date from the grid's inner table as
        /// the service enumerates; a missing grid or table yields nothing.
        /// </summary>
        IEnumerable<IJobEntry> JobMonitorRefreshService.IJobMonitorView.GetAllEntries()
        {
            var t = jobsGrid?.InnerTable;
            if (t == null)
            {
                yield break;
            }

            for (var i = 0; i < t.RowCount; i++)
            {
                yield return new JobEntryData(t.GetValueAsInt64(i, "JobEngineEntry_ID"),
                    t.GetValueAsInt64(i, "JobEngineEntry_Status_Dimension_ID"),
                    t.GetValueAsDateTime(i, "JobEngineEntry_ScheduledDate"));
            }
        }

        /// <summary>
        /// Immutable entry carrying the three per-row values the refresh service needs.
        /// </summary>
        public class JobEntryData : JobMonitorRefreshService.IJobEntry
        {
            public JobEntryData(long id, long statusId, DateTime scheduledDate)
            {
                Id = id;
                StatusId = statusId;
                ScheduledDate = scheduledDate;
            }

            public long Id { get; }

            public long StatusId { get; }

            public DateTime ScheduledDate { get; }
        }
    }
}
