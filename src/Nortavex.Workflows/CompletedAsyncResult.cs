/*
 * Provides async results that are already complete when constructed, for Begin/End-style methods
 * that finish at once. The generic form stores a value and gives it back through End.
 */
using System;
using System.Activities;

namespace Nortavex.Workflows
{
    class CompletedAsyncResult : AsyncResult
    {
        public CompletedAsyncResult(AsyncCallback callback, object state)
            : base(callback, state)
        {
            Complete(true);
        }

        public static void End(IAsyncResult result)
        {
            AsyncResult.End<CompletedAsyncResult>(result);
        }
    }

    class CompletedAsyncResult<T> : AsyncResult
    {
        T data;

        /// <summary>
        /// The data is stored before Complete is called, so End always finds it set.
        /// </summary>
        public CompletedAsyncResult(T data, AsyncCallback callback, object state)
            : base(callback, state)
        {
            this.data = data;
            Complete(true);
        }

        /// <summary>
        /// The base End validates and casts the result to this exact generic type, and then the
        /// stored value is returned.
        /// </summary>
        public static T End(IAsyncResult result)
        {
            CompletedAsyncResult<T> completedResult = AsyncResult.End<CompletedAsyncResult<T>>(result);
            return completedResult.data;
        }
    }
}
