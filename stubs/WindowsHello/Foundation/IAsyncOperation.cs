// Stand-in for the Windows Runtime async types (no registry serves them): the members the parts call.
using System.Threading.Tasks;

namespace Windows.Foundation
{
    /// <summary>
    /// An asynchronous operation with a result; awaited through
    /// <see cref="System.WindowsRuntimeSystemExtensions.GetAwaiter{TResult}"/>.
    /// </summary>
    public interface IAsyncOperation<TResult> : IAsyncInfo
    {
        /// <summary>
        /// The operation as a task.
        /// </summary>
        Task<TResult> AsTask();
    }
}
