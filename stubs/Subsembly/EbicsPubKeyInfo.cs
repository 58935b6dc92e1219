// Stand-in for the Subsembly EBICS client library (no registry serves it): an RSA public key with
// its EBICS version and the key hash that the initialisation letters show.
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace Subsembly.EBICS
{
    public class EbicsPubKeyInfo
    {
        private byte[] m_vbDigest;

        public EbicsDataBuffer Exponent { get; set; }
        public EbicsDataBuffer Modulus { get; set; }
        public EbicsSecurityCode Version { get; set; }

        /// <summary>The algorithm of GetPubKeyDigest, as EBICS names it in its XML.</summary>
        public string PubKeyDigestAlgorithm => "http://www.w3.org/2001/04/xmlenc#sha256";

        public int ModulusBitLength
        {
            get
            {
                var vb = Strip(Modulus.ToArray());
                if (vb.Length == 0) return 0;
                int nBits = (vb.Length - 1) * 8;
                for (int b = vb[0]; b != 0; b >>= 1) nBits++;
                return nBits;
            }
        }

        /// <summary>
        /// Checks that both key parts are present and that the modulus is odd, and computes the
        /// key digest from exponent, modulus and version.
        /// </summary>
        public bool ValidateKeys()
        {
            m_vbDigest = null;
            if (Exponent == null || Modulus == null || Version == EbicsSecurityCode.None)
                return false;
            var vbModulus = Strip(Modulus.ToArray());
            if (vbModulus.Length == 0 || (vbModulus[vbModulus.Length - 1] & 1) == 0 || Strip(Exponent.ToArray()).Length == 0)
                return false;
            m_vbDigest = ComputeDigest(false);
            return true;
        }

        /// <summary>
        /// SHA-256 over the hex exponent, a blank and the hex modulus, leading zeros removed (the
        /// EBICS public key hash). fUpperCase selects upper case hex digits instead of lower case.
        /// </summary>
        public EbicsDataBuffer GetPubKeyDigest(bool fUpperCase)
        {
            if (!fUpperCase && m_vbDigest != null)
                return new EbicsDataBuffer(m_vbDigest);
            return new EbicsDataBuffer(ComputeDigest(fUpperCase));
        }

        private byte[] ComputeDigest(bool fUpperCase)
        {
            string sText = Hex(Exponent.ToArray(), fUpperCase) + " " + Hex(Modulus.ToArray(), fUpperCase);
            using (var sha = SHA256.Create())
            {
                return sha.ComputeHash(Encoding.ASCII.GetBytes(sText));
            }
        }

        private static string Hex(byte[] vb, bool fUpperCase)
        {
            var sb = new StringBuilder();
            foreach (var b in Strip(vb))
                sb.Append(b.ToString(fUpperCase ? "X2" : "x2"));
            string s = sb.ToString().TrimStart('0');
            return s.Length == 0 ? "0" : s;
        }

        private static byte[] Strip(byte[] vb)
        {
            return vb.SkipWhile(b => b == 0).ToArray();
        }

        internal RSA CreateRsa()
        {
            var rsa = RSA.Create();
            rsa.ImportParameters(new RSAParameters { Exponent = Exponent.ToArray(), Modulus = Modulus.ToArray() });
            return rsa;
        }

        internal static EbicsPubKeyInfo FromRsaParameters(RSAParameters aParams, EbicsSecurityCode nVersion)
        {
            return new EbicsPubKeyInfo
            {
                Exponent = new EbicsDataBuffer(aParams.Exponent),
                Modulus = new EbicsDataBuffer(aParams.Modulus),
                Version = nVersion
            };
        }

        internal void WriteTo(XmlElement xmlKey)
        {
            xmlKey.SetAttribute("Version", Version.ToString());
            xmlKey.SetAttribute("Exponent", Convert.ToBase64String(Exponent.ToArray()));
            xmlKey.SetAttribute("Modulus", Convert.ToBase64String(Modulus.ToArray()));
        }

        internal static EbicsPubKeyInfo ReadFrom(XmlElement xmlKey)
        {
            if (xmlKey == null) return null;
            return new EbicsPubKeyInfo
            {
                Version = (EbicsSecurityCode)Enum.Parse(typeof(EbicsSecurityCode), xmlKey.GetAttribute("Version")),
                Exponent = new EbicsDataBuffer(Convert.FromBase64String(xmlKey.GetAttribute("Exponent"))),
                Modulus = new EbicsDataBuffer(Convert.FromBase64String(xmlKey.GetAttribute("Modulus")))
            };
        }
    }
}
