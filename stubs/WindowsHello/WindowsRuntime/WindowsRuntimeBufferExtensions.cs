// Stand-in for the Windows Runtime buffer conversions (no registry serves them): the members the parts call.
using System.Linq;
using Windows.Storage.Streams;

namespace System.Runtime.InteropServices.WindowsRuntime
{
    public static class WindowsRuntimeBufferExtensions
    {
        /// <summary>
        /// A copy of the buffer's bytes.
        /// </summary>
        public static byte[] ToArray(this IBuffer source)
        {
            if (source == null)
            {
                throw new ArgumentNullException(nameof(source));
            }

            return ((ByteBuffer)source).Bytes.ToArray();
        }

        /// <summary>
        /// A buffer over a copy of <paramref name="source"/>.
        /// </summary>
        public static IBuffer AsBuffer(this byte[] source)
        {
            if (source == null)
            {
                throw new ArgumentNullException(nameof(source));
            }

            return new ByteBuffer(source.ToArray());
        }
    }
}
