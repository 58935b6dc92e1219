// Stand-in for the Subsembly EBICS client library (no registry serves it): an RSA private key of
// one EBICS security code, kept in the key file of a security medium.
using System;
using System.Security.Cryptography;

namespace Subsembly.EBICS
{
    public class EbicsPrivKey
    {
        /// <summary>Key length of newly generated user and bank keys, in bits.</summary>
        internal const int DefaultKeySize = 2048;

        private readonly string m_sRsaXml;

        internal EbicsPrivKey(EbicsSecurityCode nCode, string sRsaXml)
        {
            SecurityCode = nCode;
            m_sRsaXml = sRsaXml;
            using (var rsa = CreateRsa())
            {
                KeyLength = rsa.KeySize / 8;
            }
        }

        public EbicsSecurityCode SecurityCode { get; }

        /// <summary>Modulus length in bytes.</summary>
        public int KeyLength { get; }

        internal string RsaXml => m_sRsaXml;

        internal static EbicsPrivKey Generate(EbicsSecurityCode nCode)
        {
            using (var rsa = new RSACryptoServiceProvider(DefaultKeySize))
            {
                return new EbicsPrivKey(nCode, rsa.ToXmlString(true));
            }
        }

        internal RSA CreateRsa()
        {
            var rsa = RSA.Create();
            rsa.FromXmlString(m_sRsaXml);
            return rsa;
        }

        internal EbicsPubKeyInfo GetPubKeyInfo()
        {
            using (var rsa = CreateRsa())
            {
                var pub = EbicsPubKeyInfo.FromRsaParameters(rsa.ExportParameters(false), SecurityCode);
                pub.ValidateKeys();
                return pub;
            }
        }

        /// <summary>
        /// Signs a SHA-256 hash (PKCS#1 v1.5 for every signature and authentication version in this
        /// stand-in).
        /// </summary>
        internal byte[] SignHash(byte[] vbHash)
        {
            using (var rsa = CreateRsa())
            {
                return rsa.SignHash(vbHash, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            }
        }

        internal byte[] Decrypt(byte[] vbCrypt)
        {
            using (var rsa = CreateRsa())
            {
                return rsa.Decrypt(vbCrypt, RSAEncryptionPadding.Pkcs1);
            }
        }

        /// <summary>The security code group (signature, authentication or encryption) of a code.</summary>
        internal static EbicsSecurityCode GroupOf(EbicsSecurityCode nCode)
        {
            if ((nCode & EbicsSecurityCode.SignatureMask) != 0) return EbicsSecurityCode.SignatureMask;
            if ((nCode & EbicsSecurityCode.AuthenticationMask) != 0) return EbicsSecurityCode.AuthenticationMask;
            if ((nCode & EbicsSecurityCode.EncryptionMask) != 0) return EbicsSecurityCode.EncryptionMask;
            throw new ArgumentException("No EBICS security code: " + nCode, nameof(nCode));
        }
    }
}
