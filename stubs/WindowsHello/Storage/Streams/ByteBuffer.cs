// Stand-in for the Windows Runtime buffer (no registry serves it): a buffer over a byte array.
namespace Windows.Storage.Streams
{
    internal sealed class ByteBuffer : IBuffer
    {
        public ByteBuffer(byte[] bytes)
        {
            this.Bytes = bytes;
        }

        public byte[] Bytes { get; }

        public uint Length => (uint)this.Bytes.Length;
    }
}
