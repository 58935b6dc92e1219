// Stand-in for the Windows Runtime async types (no registry serves them): the members the parts call.
namespace Windows.Foundation
{
    /// <summary>
    /// The state of an asynchronous operation.
    /// </summary>
    public enum AsyncStatus
    {
        Started = 0,
        Completed = 1,
        Canceled = 2,
        Error = 3,
    }
}
