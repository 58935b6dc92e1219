// Stand-in for Windows.Security.Credentials (Windows Hello; no registry serves it): the members the parts call.
using System;
using System.IO;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Security.Cryptography;
using Windows.Foundation;
using Windows.Security.Credentials.UI;
using Windows.Storage.Streams;

namespace Windows.Security.Credentials
{
    /// <summary>
    /// A user's key pair: the public key is handed out, the private key only signs, after the user
    /// consents.
    /// </summary>
    public sealed class KeyCredential
    {
        private readonly string keyXml;

        internal KeyCredential(string name, string keyXml)
        {
            this.Name = name;
            this.keyXml = keyXml;
        }

        public string Name { get; }

        /// <summary>
        /// The public key as an X.509 SubjectPublicKeyInfo (DER).
        /// </summary>
        public IBuffer RetrievePublicKey()
        {
            using (var rsa = new RSACryptoServiceProvider())
            {
                rsa.FromXmlString(this.keyXml);
                var parameters = rsa.ExportParameters(false);
                var publicKey = Der(0x30, Der(0x02, UnsignedInteger(parameters.Modulus)), Der(0x02, UnsignedInteger(parameters.Exponent)));
                var rsaEncryption = Der(0x30, Der(0x06, new byte[] { 0x2A, 0x86, 0x48, 0x86, 0xF7, 0x0D, 0x01, 0x01, 0x01 }), Der(0x05));
                var bitString = new byte[publicKey.Length + 1];
                Array.Copy(publicKey, 0, bitString, 1, publicKey.Length);
                return Der(0x30, rsaEncryption, Der(0x03, bitString)).AsBuffer();
            }
        }

        /// <summary>
        /// Signs <paramref name="data"/> (RSA PKCS#1 v1.5 over SHA-256) once the user consents.
        /// </summary>
        public IAsyncOperation<KeyCredentialOperationResult> RequestSignAsync(IBuffer data)
        {
            var bytes = data.ToArray();
            return new TaskAsyncOperation<KeyCredentialOperationResult>(() =>
            {
                var consent = UserConsentVerifier.RequestVerificationAsync("Sign in as " + this.Name + "?").AsTask().Result;
                if (consent != UserConsentVerificationResult.Verified)
                {
                    return new KeyCredentialOperationResult(KeyCredentialStatus.UserCanceled, null);
                }

                using (var rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(this.keyXml);
                    return new KeyCredentialOperationResult(KeyCredentialStatus.Success, rsa.SignData(bytes, CryptoConfig.MapNameToOID("SHA256")).AsBuffer());
                }
            });
        }

        private static byte[] UnsignedInteger(byte[] value)
        {
            // A leading zero keeps a value with its top bit set positive.
            if (value.Length > 0 && value[0] >= 0x80)
            {
                var padded = new byte[value.Length + 1];
                Array.Copy(value, 0, padded, 1, value.Length);
                return padded;
            }

            return value;
        }

        private static byte[] Der(byte tag, params byte[][] contents)
        {
            using (var body = new MemoryStream())
            {
                foreach (var content in contents)
                {
                    body.Write(content, 0, content.Length);
                }

                using (var result = new MemoryStream())
                {
                    result.WriteByte(tag);
                    var length = (int)body.Length;
                    if (length < 0x80)
                    {
                        result.WriteByte((byte)length);
                    }
                    else
                    {
                        var lengthBytes = BitConverter.GetBytes(length);
                        Array.Reverse(lengthBytes);
                        int skip = 0;
                        while (lengthBytes[skip] == 0)
                        {
                            skip++;
                        }

                        result.WriteByte((byte)(0x80 | (4 - skip)));
                        result.Write(lengthBytes, skip, 4 - skip);
                    }

                    body.WriteTo(result);
                    return result.ToArray();
                }
            }
        }
    }
}
