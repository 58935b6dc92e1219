// Stand-in for the Subsembly EBICS client library (no registry serves it): the file security
// medium. Its ID is the path of a password-protected key file (Crypto/CryKeyFile) holding real
// RSA keys per subscriber; every stored or removed key is written back to the file at once.
using System;
using System.IO;
using System.Linq;
using Subsembly.Crypto;

namespace Subsembly.EBICS
{
    public class EbicsSecurityMediumFileSMB : IEbicsSecurityMedium, IEbicsSecurityMediumPrivKeys
    {
        private CryKeyFile m_aKeyFile;
        private string m_sPath;

        public string SecurityMediumID => m_sPath;
        public EbicsSecurityMediumState State { get; private set; }
        public EbicsSecurityMediumErrorCode LastError { get; private set; }

        public bool Create(string sSecurityMediaID, string sPassword)
        {
            Release();
            try
            {
                var aKeyFile = CryKeyFile.Create(sPassword ?? "");
                File.WriteAllBytes(sSecurityMediaID, aKeyFile.Seal());
                m_aKeyFile = aKeyFile;
            }
            catch (Exception x) when (x is IOException || x is UnauthorizedAccessException || x is ArgumentException)
            {
                LastError = EbicsSecurityMediumErrorCode.IOError;
                return false;
            }

            m_sPath = sSecurityMediaID;
            State = EbicsSecurityMediumState.Authenticated;
            LastError = EbicsSecurityMediumErrorCode.None;
            return true;
        }

        public bool Select(string sSecurityMediaID)
        {
            Release();
            if (!File.Exists(sSecurityMediaID))
            {
                LastError = EbicsSecurityMediumErrorCode.NotFound;
                return false;
            }
            if (!CryKeyFile.IsKeyFile(File.ReadAllBytes(sSecurityMediaID)))
            {
                LastError = EbicsSecurityMediumErrorCode.BadFormat;
                return false;
            }

            m_sPath = sSecurityMediaID;
            State = EbicsSecurityMediumState.Selected;
            LastError = EbicsSecurityMediumErrorCode.None;
            return true;
        }

        public bool Authenticate(string sPassword)
        {
            if (State == EbicsSecurityMediumState.Empty)
            {
                LastError = EbicsSecurityMediumErrorCode.NotFound;
                return false;
            }

            var aKeyFile = CryKeyFile.Open(File.ReadAllBytes(m_sPath), sPassword, out var nError);
            LastError = nError;
            if (aKeyFile == null)
                return false;

            m_aKeyFile = aKeyFile;
            State = EbicsSecurityMediumState.Authenticated;
            return true;
        }

        public void Release()
        {
            m_aKeyFile = null;
            m_sPath = null;
            State = EbicsSecurityMediumState.Empty;
        }

        public IEbicsSecurityOperations GetSecurityOperations(EbicsContact aContact)
        {
            return new EbicsSecurityOperations(this, aContact);
        }

        public EbicsPubKeyInfo GetPubKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            return FindKey(aContact, nCode)?.GetPubKeyInfo();
        }

        public byte[] SignHash(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbHash)
        {
            return RequireKey(aContact, nCode).SignHash(vbHash);
        }

        public byte[] Decrypt(EbicsContact aContact, EbicsSecurityCode nCode, byte[] vbCrypt)
        {
            return RequireKey(aContact, nCode).Decrypt(vbCrypt);
        }

        /// <summary>
        /// The key of the code's group (signature, authentication or encryption); its own code may
        /// differ from the one asked for. Throws when the medium holds none.
        /// </summary>
        public EbicsPrivKey GetPrivKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            return RequireKey(aContact, nCode);
        }

        /// <summary>Stores the key, replacing a key of the same group, and writes the file.</summary>
        public void StorePrivKey(EbicsContact aContact, EbicsPrivKey aPrivKey)
        {
            var aUser = RequireKeyFile().FindUserData(aContact.HostID, aContact.PartnerID, aContact.UserID, true);
            var nGroup = EbicsPrivKey.GroupOf(aPrivKey.SecurityCode);
            aUser.UserKeys.RemoveAll(k => (k.KeyType & nGroup) != 0);
            int nNumber = m_aKeyFile.UserDatas.SelectMany(u => u.UserKeys).Select(k => k.KeyNumber).DefaultIfEmpty(0).Max() + 1;
            aUser.UserKeys.Add(new CryKeyFileKey(nNumber, aPrivKey.SecurityCode, aPrivKey.RsaXml));
            Save();
        }

        private EbicsPrivKey FindKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            var aUser = RequireKeyFile().FindUserData(aContact.HostID, aContact.PartnerID, aContact.UserID, false);
            var nGroup = EbicsPrivKey.GroupOf(nCode);
            var aKey = aUser?.UserKeys.FirstOrDefault(k => (k.KeyType & nGroup) != 0);
            return aKey == null ? null : new EbicsPrivKey(aKey.KeyType, aKey.RsaXml);
        }

        private EbicsPrivKey RequireKey(EbicsContact aContact, EbicsSecurityCode nCode)
        {
            var aKey = FindKey(aContact, nCode);
            if (aKey == null)
            {
                LastError = EbicsSecurityMediumErrorCode.NoKey;
                throw new InvalidOperationException(
                    EbicsSecurityMediumError.GetErrorText(EbicsSecurityMediumType.SMFileSMB, m_sPath, LastError) + " (" + nCode + ")");
            }
            return aKey;
        }

        private CryKeyFile RequireKeyFile()
        {
            if (State != EbicsSecurityMediumState.Authenticated || m_aKeyFile == null)
            {
                LastError = EbicsSecurityMediumErrorCode.NotAuthenticated;
                throw new InvalidOperationException(
                    EbicsSecurityMediumError.GetErrorText(EbicsSecurityMediumType.SMFileSMB, m_sPath, LastError));
            }
            return m_aKeyFile;
        }

        private void Save()
        {
            File.WriteAllBytes(m_sPath, m_aKeyFile.Seal());
        }
    }
}
