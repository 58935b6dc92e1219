// Stand-in for the Windows Runtime async types (no registry serves them): awaiting an operation.
using System.Runtime.CompilerServices;
using Windows.Foundation;

namespace System
{
    /// <summary>
    /// Lets <c>await</c> take an <see cref="IAsyncOperation{TResult}"/>.
    /// </summary>
    public static class WindowsRuntimeSystemExtensions
    {
        public static TaskAwaiter<TResult> GetAwaiter<TResult>(this IAsyncOperation<TResult> source)
        {
            return source.AsTask().GetAwaiter();
        }
    }
}
