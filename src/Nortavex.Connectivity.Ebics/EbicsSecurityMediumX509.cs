/*
 * Implements the library's security-medium interfaces with an RSA key taken from a certificate in
 * the current user's store. Select must succeed first: it finds the certificate, caches its
 * private key and sets the state to Authenticated. Decrypt, GetPubKey and SignHash each check that
 * state before using the cached key, and Release disposes the key and sets the state back to
 * Empty. Password, PIN, medium creation and private-key storage members throw
 * NotSupportedException or return false. The Obsolete attribute is marked as an error, so any code
 * that references the type fails to compile.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

using Subsembly.EBICS;
using Subsembly.Crypto;
using System.Security.Cryptography.Xml;

namespace Nortavex.Connectivity.Ebics
{
    [Obsolete("SignHash is not working properly", true)]
    public class EbicsSecurityMediumX509 : IEbicsSecurityMedium, IEbicsSecurityMediumPrivKeys
    {
        /// <summary>
        /// Set by the constructor and returned only by GetStoredContacts; the contact arguments of
        /// the other methods are not read.
        /// </summary>
        private EbicsContact contact;
        private X509Certificate2 certificate;
        /// <summary>
        /// Private key taken from the certificate in Select, read by Decrypt, GetPubKey and
        /// SignHash, and disposed in Release.
        /// </summary>
        private RSACryptoServiceProvider RSA;

        public EbicsSecurityMediumX509(EbicsContact aContact)
        {
            contact = aContact;
        }


        #region IEbicsSecurityMedium Members

        public bool CanChangePIN { get { return false; } }
        public EbicsSecurityMediumErrorCode LastError { get; private set; }
        public string SecurityMedium { get { return "0000"; } }
        public string SecurityMediumID { get; private set; }
        /// <summary>
        /// Reports SMVoid even though the keys come from a certificate store.
        /// </summary>
        public EbicsSecurityMediumType SecurityMediumType { get { return EbicsSecurityMediumType.SMVoid; } }
        public EbicsSecurityMediumState State { get; private set; }
        public EbicsSecurityCode SupportedSecurityCodes
        {
            get
            {
                // Both codes are combined with bitwise OR, so a test of either flag against this
                // value finds it set.
                return EbicsSecurityCode.RSA_2048_SHA_256 | EbicsSecurityCode.A005;
            }
        }

        public bool Authenticate(string sPassword)
        {
            throw new NotSupportedException("Authenticate not needed");
        }

        public bool ChangePIN(string sOldPassword, string sNewPassword)
        {
            return false;
        }

        public bool Create(string sSecurityMediaID, string sPassword)
        {
            throw new NotSupportedException();
        }

        public byte[] Decrypt(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbCrypt)
        {
            // Only Select sets Authenticated, so calling before a successful Select throws here;
            // after Release the state is Empty and this throws again.
            if (State != EbicsSecurityMediumState.Authenticated)
                throw new InvalidOperationException("This security medium instance is not in the Authenticated state.");
            // The cached key object is kept for later operations, and the false argument selects
            // PKCS#1 v1.5 padding rather than OAEP.
            RSACryptoServiceProvider privateKey = RSA;
            {
                return privateKey.Decrypt(vbCrypt, false);
            }
        }

        /// <summary>
        /// Passes a null contact, which the full overload never reads.
        /// </summary>
        public byte[] Decrypt(EbicsSecurityCode nCode, byte[] vbCrypt)
        {
            return Decrypt(null, nCode, vbCrypt);
        }

        public EbicsPasswordInfo GetPasswordInfo()
        {
            throw new NotSupportedException("No password");
        }

        public EbicsPubKeyInfo GetPubKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            if (State != EbicsSecurityMediumState.Authenticated)
                throw new InvalidOperationException("This security medium instance is not in the Authenticated state.");

            EbicsPubKeyInfo pubKey = new EbicsPubKeyInfo();

            // The false argument exports only the public part; modulus and exponent come as
            // unsigned big-endian byte arrays.
            RSAParameters parameters = RSA.ExportParameters(false);
            byte[] exponent = parameters.Exponent;
            byte[] modulus = parameters.Modulus;

            pubKey.Exponent = new EbicsDataBuffer(exponent);
            pubKey.Modulus = new EbicsDataBuffer(modulus);
            // nCode only labels the result; the same key is returned for every code passed.
            pubKey.Version = nCode;
            pubKey.ValidateKeys(); // this must be called to make DigestVal valid
            return pubKey;
        }

        public EbicsPubKeyInfo GetPubKey(EbicsSecurityCode nCode)
        {
            return GetPubKey(null, nCode);
        }

        public EbicsContact[] GetStoredContacts()
        {
            return new EbicsContact[] { contact };
        }

        public void Release()
        {
            RSA.Dispose();
            certificate = null;
            State = EbicsSecurityMediumState.Empty;
        }

        public bool Select(string sSecurityMediaID)
        {
            // Certificates from that issuer whose subject matches the medium ID are searched first;
            // the subject search alone is used only when none is found, and the first match is taken.
            X509Store store = new X509Store(StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            // With validOnly false, expired or untrusted certificates are also returned by both
            // searches.
            var certs = store.Certificates.Find(X509FindType.FindByIssuerName, "SuperVerisignRootCA", false)
                .Find(X509FindType.FindBySubjectName, sSecurityMediaID, false);
            if (certs.Count == 0)
                certs = store.Certificates.Find(X509FindType.FindBySubjectName, sSecurityMediaID, false);
            // The collection already found stays usable after the store is closed.
            store.Close();

            if (certs.Count > 0)
            {
                certificate = certs[0];
                // The cast needs a CryptoServiceProvider key; a certificate with any other key
                // type throws InvalidCastException here, before the state changes.
                RSA = (RSACryptoServiceProvider)certificate.PrivateKey;
                State = EbicsSecurityMediumState.Authenticated;
                SecurityMediumID = sSecurityMediaID;
                return true;
            }
            return false;
        }

        public byte[] SignHash(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbHash)
        {
            if (State != EbicsSecurityMediumState.Authenticated)
                throw new InvalidOperationException("This security medium instance is not in the Authenticated state.");
            // Modulus length in bytes, so a 2048-bit key gives 256.
            int keySize = RSA.ExportParameters(false).Modulus.Length;
            byte[] msg = new byte[keySize];

            // inspired by: https://stackoverflow.com/questions/828721/can-you-sign-without-the-hashing-in-c-sharp/828747#828747
            // size of encoded data
            int nHashSize = vbHash.Length;
            // ASN1 prefix for SHA256
            byte[] abyteASN1Prefix = new byte[]
            {
                0x30, 0x31, 0x30, 0x0D,
                0x06, 0x09, 0x60, 0x86,
                0x48, 0x01, 0x65,  0x03,
                0x04, 0x02, 0x01, 0x05,
                0x00, 0x04, 0x20
            };
            // size of the ASN1 prefix
            int nASN1PrefixSize = abyteASN1Prefix.Length;

            // create the padded BT1-Message
            int nMessageLength = nASN1PrefixSize + nHashSize;
            byte[] messageToSign = new byte[nASN1PrefixSize + nHashSize];
            // copy ASN1Prefix to messageToSign
            Buffer.BlockCopy(abyteASN1Prefix, 0, messageToSign, 0, nASN1PrefixSize);
            // copy hash to messageToSign
            Buffer.BlockCopy(vbHash, 0, messageToSign, nASN1PrefixSize, nHashSize);
            // create messageToSign + padding
            msg[1] = 0x01;
            // For a 256-byte key and a 32-byte hash, nMessageLength is 19 + 32 = 51, so 0xFF fills
            // indices 2 to 203 and index 204 stays zero as the separator.
            for (int i = 2; i < keySize - nMessageLength - 1; i++)
            {
                msg[i] = 0xff;
            }
            // Places prefix and hash at the end of the block; in the example above that is indices
            // 205 to 255, with index 0 left zero.
            Buffer.BlockCopy(messageToSign, 0, msg, keySize - nMessageLength, nMessageLength);
            CryNN.Decode(msg);

            using (var shaM = new SHA256Managed())
            {
                // The value returned is SignHash over vbHash with the SHA-256 identifier, which
                // applies the same PKCS#1 v1.5 padding as the block built above.
                return RSA.SignHash(vbHash, CryptoConfig.MapNameToOID("SHA256"));
            }
        }

        /// <summary>
        /// Passes a null contact, which the full overload never reads.
        /// </summary>
        public byte[] SignHash(EbicsSecurityCode nCode, byte[] vbHash)
        {
            return SignHash(null, nCode, vbHash);
        }

        /// <summary>
        /// The key is only used in place from the certificate, so exporting or storing private keys
        /// throws.
        /// </summary>
        public EbicsPrivKey GetPrivKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            throw new NotSupportedException();
        }

        public void StorePrivKey(EbicsContact aContact, EbicsPrivKey aPrivKey)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region IEbicsSecurityMediumPrivKeys Members

        public IEbicsSecurityOperations GetSecurityOperations(EbicsContact aContact)
        {
            throw new NotSupportedException();
        }

        public void DeletePrivKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
