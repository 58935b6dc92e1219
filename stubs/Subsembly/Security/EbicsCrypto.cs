// Stand-in for the Subsembly EBICS client library (no registry serves it): the order data
// processing both ends share: SHA-256, compression, and encryption with a random AES-128
// transaction key that is itself RSA-encrypted (PKCS#1 v1.5) for the receiver, as E002 does.
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;

namespace Subsembly.EBICS.Security
{
    public static class EbicsCrypto
    {
        public static byte[] Sha256(byte[] vbData)
        {
            using (var sha = SHA256.Create())
            {
                return sha.ComputeHash(vbData);
            }
        }

        public static byte[] Compress(byte[] vbData)
        {
            using (var memory = new MemoryStream())
            {
                using (var deflate = new DeflateStream(memory, CompressionMode.Compress, true))
                {
                    deflate.Write(vbData, 0, vbData.Length);
                }
                return memory.ToArray();
            }
        }

        public static byte[] Decompress(byte[] vbData)
        {
            using (var deflate = new DeflateStream(new MemoryStream(vbData), CompressionMode.Decompress))
            using (var memory = new MemoryStream())
            {
                deflate.CopyTo(memory);
                return memory.ToArray();
            }
        }

        /// <summary>Encrypts vbData for the holder of aReceiverKey; vbEncryptedKey returns the transaction key.</summary>
        public static byte[] Encrypt(byte[] vbData, EbicsPubKeyInfo aReceiverKey, out byte[] vbEncryptedKey)
        {
            using (var aes = CreateAes())
            {
                aes.GenerateKey();
                using (var rsa = aReceiverKey.CreateRsa())
                {
                    vbEncryptedKey = rsa.Encrypt(aes.Key, RSAEncryptionPadding.Pkcs1);
                }
                using (var enc = aes.CreateEncryptor())
                {
                    return enc.TransformFinalBlock(vbData, 0, vbData.Length);
                }
            }
        }

        /// <summary>Decrypts with the plain transaction key.</summary>
        public static byte[] Decrypt(byte[] vbCrypt, byte[] vbTransactionKey)
        {
            using (var aes = CreateAes())
            {
                aes.Key = vbTransactionKey;
                using (var dec = aes.CreateDecryptor())
                {
                    return dec.TransformFinalBlock(vbCrypt, 0, vbCrypt.Length);
                }
            }
        }

        public static bool VerifyHash(EbicsPubKeyInfo aKey, byte[] vbHash, byte[] vbSignature)
        {
            if (aKey == null || vbSignature == null) return false;
            using (var rsa = aKey.CreateRsa())
            {
                return rsa.VerifyHash(vbHash, vbSignature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            }
        }

        private static Aes CreateAes()
        {
            var aes = Aes.Create();
            aes.KeySize = 128;
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            aes.IV = new byte[16];
            return aes;
        }
    }
}
