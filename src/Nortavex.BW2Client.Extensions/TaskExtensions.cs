/*
 * Helpers that block on asynchronous work, plus one that repeats an action on a fixed period until
 * cancelled.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions
{
    public static class TaskExtensions
    {
        public static void RunSync(this Task source)
        {
            RunSync(async () =>
            {
                await source;
            });
        }

        public static T RunSync<T>(this Task<T> source)
        {
            return RunSync(async () =>
            {
                return await source;
            });
        }

        public static void RunSync(this Func<Task> source)
        {
            // Starts the delegate on the thread pool, and Unwrap yields its inner task;
            // GetAwaiter().GetResult() rethrows the original exception rather than an
            // AggregateException.
            var task = Task.Factory.StartNew(source).Unwrap();
            task.GetAwaiter().GetResult();
        }

        public static T RunSync<T>(this Func<Task<T>> source)
        {
            var task = Task.Factory.StartNew(source).Unwrap();
            return task.GetAwaiter().GetResult();
        }

        /// <summary>
        /// Waits one period before each call. A cancellation during the wait is absorbed and ends
        /// the loop without a further call, and an exception thrown by source leaves the loop.
        /// </summary>
        public static async void RunOnTimer(this Action source, TimeSpan period, CancellationToken cancellationToken)
        {
            while (!cancellationToken.IsCancellationRequested)
            {
                try
                {
                    await Task.Delay(period, cancellationToken);
                }
                catch (OperationCanceledException)
                {
                }

                if (!cancellationToken.IsCancellationRequested)
                {
                    source();
                }
            }
        }
    }
}
