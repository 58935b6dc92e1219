// Stand-in for the Subsembly EBICS client library (no registry serves it): an immutable byte
// buffer for order data and key parts.
using System;
using System.IO;

namespace Subsembly.EBICS
{
    public class EbicsDataBuffer
    {
        private readonly byte[] m_vbData;

        public EbicsDataBuffer(byte[] vbData)
        {
            m_vbData = (byte[])(vbData ?? throw new ArgumentNullException(nameof(vbData))).Clone();
        }

        public int Length => m_vbData.Length;

        public Stream OpenRead()
        {
            return new MemoryStream(m_vbData, false);
        }

        public byte[] ToArray()
        {
            return (byte[])m_vbData.Clone();
        }
    }
}
