// Stand-in for the Windows Runtime async types (no registry serves them): the members the parts call.
namespace Windows.Foundation
{
    /// <summary>
    /// An asynchronous operation whose state can be polled.
    /// </summary>
    public interface IAsyncInfo
    {
        AsyncStatus Status { get; }
    }
}
