// Stand-in for the Windows Runtime async types (no registry serves them): an operation over a task.
using System;
using System.Threading.Tasks;

namespace Windows.Foundation
{
    /// <summary>
    /// An <see cref="IAsyncOperation{TResult}"/> that runs its work on the thread pool.
    /// </summary>
    internal sealed class TaskAsyncOperation<TResult> : IAsyncOperation<TResult>
    {
        private readonly Task<TResult> task;

        public TaskAsyncOperation(Func<TResult> work)
        {
            this.task = Task.Run(work);
        }

        public AsyncStatus Status
        {
            get
            {
                switch (this.task.Status)
                {
                    case TaskStatus.RanToCompletion:
                        return AsyncStatus.Completed;
                    case TaskStatus.Canceled:
                        return AsyncStatus.Canceled;
                    case TaskStatus.Faulted:
                        return AsyncStatus.Error;
                    default:
                        return AsyncStatus.Started;
                }
            }
        }

        public Task<TResult> AsTask()
        {
            return this.task;
        }
    }
}
