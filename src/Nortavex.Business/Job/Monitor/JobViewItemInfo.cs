/*
 * Mutable row model for the job view. It also satisfies the refresh service's entry interface
 * through Id, StatusId and ScheduledDate.
 */
using System;

namespace Nortavex.Business.Job.Monitor
{
    public class JobViewItemInfo : JobMonitorRefreshService.IJobEntry
    {
        public long Id { get; set; }

        public string Status { get; set; }

        public long StatusId { get; set; }

        public string Code { get; set; }

        public string Description { get; set; }

        public string User { get; set; }

        public int Progress { get; set; }

        public DateTime? Start { get; set; }

        public DateTime? Finish { get; set; }

        public DateTime ScheduledDate { get; set; }

        public string Message { get; set; }

        public string ItemShortText { get; set; }

        /// <summary>
        /// Copies every property except Id, so an existing entry can take refreshed values in place
        /// while keeping its identifier.
        /// </summary>
        public void CopyFrom(JobViewItemInfo item)
        {
            Status = item.Status;
            StatusId = item.StatusId;
            Code = item.Code;
            Description = item.Description;
            User = item.User;
            Progress = item.Progress;
            Start = item.Start;
            Finish = item.Finish;
            ScheduledDate = item.ScheduledDate;
            Message = item.Message;
            ItemShortText = item.ItemShortText;
        }
    }
}
