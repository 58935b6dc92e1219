// Stand-in for the Windows Runtime buffer (no registry serves it): the members the parts call.
namespace Windows.Storage.Streams
{
    /// <summary>
    /// A block of bytes; <see cref="System.Runtime.InteropServices.WindowsRuntime.WindowsRuntimeBufferExtensions"/>
    /// converts it to and from byte arrays.
    /// </summary>
    public interface IBuffer
    {
        uint Length { get; }
    }
}
