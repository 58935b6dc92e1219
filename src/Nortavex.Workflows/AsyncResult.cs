using System;
using System.Threading;

namespace Nortavex.Workflows
{
    /// <summary>
    /// Base of the IAsyncResult objects the instance store hands back: completed once by Complete,
    /// optionally with the operation's exception; End waits for completion and rethrows that
    /// exception. The callback runs once, after completion.
    /// </summary>
    abstract class AsyncResult : IAsyncResult
    {
        private readonly AsyncCallback callback;
        private readonly object thisLock = new object();
        private ManualResetEvent waitHandle;
        private Exception exception;
        private bool endCalled;

        protected AsyncResult(AsyncCallback callback, object state)
        {
            this.callback = callback;
            AsyncState = state;
        }

        public object AsyncState { get; }

        public bool CompletedSynchronously { get; private set; }

        public bool IsCompleted { get; private set; }

        public WaitHandle AsyncWaitHandle
        {
            get
            {
                lock (thisLock)
                {
                    // Created on demand; set at once when the operation has already completed.
                    if (waitHandle == null)
                    {
                        waitHandle = new ManualResetEvent(IsCompleted);
                    }
                    return waitHandle;
                }
            }
        }

        protected void Complete(bool completedSynchronously)
        {
            Complete(completedSynchronously, null);
        }

        protected void Complete(bool completedSynchronously, Exception exception)
        {
            lock (thisLock)
            {
                if (IsCompleted)
                {
                    throw new InvalidOperationException("The asynchronous operation has already completed.");
                }

                this.exception = exception;
                CompletedSynchronously = completedSynchronously;
                IsCompleted = true;
                waitHandle?.Set();
            }

            callback?.Invoke(this);
        }

        /// <summary>
        /// Waits for the operation, then returns the result object; may be called once per result.
        /// </summary>
        protected static TAsyncResult End<TAsyncResult>(IAsyncResult result)
            where TAsyncResult : AsyncResult
        {
            if (result == null)
            {
                throw new ArgumentNullException(nameof(result));
            }

            if (!(result is TAsyncResult asyncResult))
            {
                throw new ArgumentException("The IAsyncResult was not created by this operation.", nameof(result));
            }

            lock (asyncResult.thisLock)
            {
                if (asyncResult.endCalled)
                {
                    throw new InvalidOperationException("End has already been called for this asynchronous operation.");
                }
                asyncResult.endCalled = true;
            }

            if (!asyncResult.IsCompleted)
            {
                asyncResult.AsyncWaitHandle.WaitOne();
            }

            asyncResult.waitHandle?.Close();

            if (asyncResult.exception != null)
            {
                throw asyncResult.exception;
            }

            return asyncResult;
        }
    }
}
