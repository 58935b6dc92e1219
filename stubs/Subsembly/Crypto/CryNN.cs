// Stand-in for the Subsembly crypto library (no registry serves it): a natural number of any
// size, decoded from big-endian bytes (as RSA blocks are written); backed by BigInteger.
using System;
using System.Linq;
using System.Numerics;

namespace Subsembly.Crypto
{
    public class CryNN
    {
        private readonly BigInteger m_nValue;

        private CryNN(BigInteger nValue)
        {
            m_nValue = nValue;
        }

        /// <summary>Reads vb as an unsigned big-endian number.</summary>
        public static CryNN Decode(byte[] vb)
        {
            if (vb == null) throw new ArgumentNullException(nameof(vb));
            // BigInteger takes little-endian two's complement: reverse and add a zero sign byte.
            return new CryNN(new BigInteger(vb.Reverse().Concat(new byte[] { 0 }).ToArray()));
        }

        public override string ToString()
        {
            return m_nValue.ToString();
        }
    }
}
