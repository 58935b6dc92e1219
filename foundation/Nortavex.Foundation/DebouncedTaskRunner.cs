using System;
using System.Threading;
using System.Threading.Tasks;

namespace Nortavex
{
    /// <summary>
    /// Runs a job once a burst of requests has calmed down: every <see cref="Execute"/> restarts
    /// the quiet delay, but a pending job runs at the latest once the longest wait has passed since
    /// the first request of the burst. Before the job the given readiness task is awaited. Only
    /// the job of the last request runs.
    /// </summary>
    public class DebouncedTaskRunner
    {
        private readonly object sync = new object();
        private readonly int delayMilliseconds;
        private readonly int maxWaitMilliseconds;
        private Timer timer;
        private DateTime? firstRequest;
        private Func<Task> pendingReady;
        private Func<Task> pendingJob;

        /// <param name="delayMilliseconds">Quiet time after the last request before the job runs.</param>
        /// <param name="maxWaitMilliseconds">Longest time a request waits while requests keep coming.</param>
        public DebouncedTaskRunner(int delayMilliseconds, int maxWaitMilliseconds)
        {
            this.delayMilliseconds = delayMilliseconds;
            this.maxWaitMilliseconds = maxWaitMilliseconds;
        }

        public void Execute(Func<Task> readyTask, Func<Task> job)
        {
            lock (sync)
            {
                pendingReady = readyTask;
                pendingJob = job;
                var now = DateTime.UtcNow;
                if (firstRequest == null) firstRequest = now;
                var waitLeft = firstRequest.Value.AddMilliseconds(maxWaitMilliseconds) - now;
                var due = Math.Max(0, Math.Min(delayMilliseconds, (int)waitLeft.TotalMilliseconds));
                if (timer == null)
                    timer = new Timer(OnTimer, null, due, Timeout.Infinite);
                else
                    timer.Change(due, Timeout.Infinite);
            }
        }

        private async void OnTimer(object state)
        {
            Func<Task> ready, job;
            lock (sync)
            {
                ready = pendingReady;
                job = pendingJob;
                pendingReady = null;
                pendingJob = null;
                firstRequest = null;
            }
            if (job == null) return;
            if (ready != null) await ready();
            await job();
        }
    }
}
