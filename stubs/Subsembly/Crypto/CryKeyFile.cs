// Stand-in for the Subsembly crypto library (no registry serves it): the password-protected key
// file behind the file security medium. On disk it is XML holding a salt, a password verifier and
// the AES-256 encrypted key list; the AES key and verifier come from the password by PBKDF2.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using Subsembly.EBICS;

namespace Subsembly.Crypto
{
    public class CryKeyFile
    {
        private const int Iterations = 10000;

        private byte[] m_vbSalt;
        private byte[] m_vbKey;
        private byte[] m_vbVerifier;

        public List<CryKeyFileUserData> UserDatas { get; } = new List<CryKeyFileUserData>();

        /// <summary>A new, empty key file protected by sPassword.</summary>
        internal static CryKeyFile Create(string sPassword)
        {
            var aFile = new CryKeyFile { m_vbSalt = new byte[16] };
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(aFile.m_vbSalt);
            }
            aFile.DeriveKey(sPassword);
            return aFile;
        }

        /// <summary>Whether vbFile has the outer form of a key file (readable without password).</summary>
        internal static bool IsKeyFile(byte[] vbFile)
        {
            return ReadOuter(vbFile) != null;
        }

        /// <summary>
        /// Opens a key file with sPassword; returns null and sets nError when the file is no key
        /// file or the password is wrong.
        /// </summary>
        internal static CryKeyFile Open(byte[] vbFile, string sPassword, out EbicsSecurityMediumErrorCode nError)
        {
            var xmlRoot = ReadOuter(vbFile);
            if (xmlRoot == null)
            {
                nError = EbicsSecurityMediumErrorCode.BadFormat;
                return null;
            }

            var aFile = new CryKeyFile { m_vbSalt = Convert.FromBase64String(xmlRoot.GetAttribute("Salt")) };
            aFile.DeriveKey(sPassword ?? "");
            if (!aFile.m_vbVerifier.SequenceEqual(Convert.FromBase64String(xmlRoot.GetAttribute("Verifier"))))
            {
                nError = EbicsSecurityMediumErrorCode.WrongPassword;
                return null;
            }

            byte[] vbPlain;
            using (var aes = Aes.Create())
            {
                aes.Key = aFile.m_vbKey;
                aes.IV = Convert.FromBase64String(xmlRoot.GetAttribute("IV"));
                var vbCrypt = Convert.FromBase64String(xmlRoot.InnerText);
                using (var dec = aes.CreateDecryptor())
                {
                    vbPlain = dec.TransformFinalBlock(vbCrypt, 0, vbCrypt.Length);
                }
            }

            var xmlKeys = new XmlDocument();
            xmlKeys.LoadXml(Encoding.UTF8.GetString(vbPlain));
            foreach (XmlElement xmlUser in xmlKeys.DocumentElement.SelectNodes("UserData"))
            {
                var aUser = new CryKeyFileUserData(xmlUser.GetAttribute("HostID"), xmlUser.GetAttribute("PartnerID"),
                    xmlUser.GetAttribute("UserID"));
                foreach (XmlElement xmlKey in xmlUser.SelectNodes("UserKey"))
                {
                    aUser.UserKeys.Add(new CryKeyFileKey(int.Parse(xmlKey.GetAttribute("KeyNumber")),
                        (EbicsSecurityCode)Enum.Parse(typeof(EbicsSecurityCode), xmlKey.GetAttribute("KeyType")),
                        xmlKey.InnerText));
                }
                aFile.UserDatas.Add(aUser);
            }

            nError = EbicsSecurityMediumErrorCode.None;
            return aFile;
        }

        /// <summary>The file content, encrypted under the password this file was created or opened with.</summary>
        internal byte[] Seal()
        {
            var xmlKeys = new XmlDocument();
            var xmlList = xmlKeys.AppendChild(xmlKeys.CreateElement("Keys"));
            foreach (var aUser in UserDatas)
            {
                var xmlUser = (XmlElement)xmlList.AppendChild(xmlKeys.CreateElement("UserData"));
                xmlUser.SetAttribute("HostID", aUser.HostID);
                xmlUser.SetAttribute("PartnerID", aUser.PartnerID);
                xmlUser.SetAttribute("UserID", aUser.UserID);
                foreach (var aKey in aUser.UserKeys)
                {
                    var xmlKey = (XmlElement)xmlUser.AppendChild(xmlKeys.CreateElement("UserKey"));
                    xmlKey.SetAttribute("KeyNumber", aKey.KeyNumber.ToString());
                    xmlKey.SetAttribute("KeyType", aKey.KeyType.ToString());
                    xmlKey.InnerText = aKey.RsaXml;
                }
            }

            var vbPlain = Encoding.UTF8.GetBytes(xmlKeys.OuterXml);
            var xmlFile = new XmlDocument();
            var xmlRoot = (XmlElement)xmlFile.AppendChild(xmlFile.CreateElement("CryKeyFile"));
            using (var aes = Aes.Create())
            {
                aes.Key = m_vbKey;
                aes.GenerateIV();
                using (var enc = aes.CreateEncryptor())
                {
                    xmlRoot.InnerText = Convert.ToBase64String(enc.TransformFinalBlock(vbPlain, 0, vbPlain.Length));
                }
                xmlRoot.SetAttribute("IV", Convert.ToBase64String(aes.IV));
            }
            xmlRoot.SetAttribute("Salt", Convert.ToBase64String(m_vbSalt));
            xmlRoot.SetAttribute("Verifier", Convert.ToBase64String(m_vbVerifier));
            return Encoding.UTF8.GetBytes(xmlFile.OuterXml);
        }

        internal CryKeyFileUserData FindUserData(string sHostID, string sPartnerID, string sUserID, bool fCreate)
        {
            var aUser = UserDatas.FirstOrDefault(u => u.HostID == sHostID && u.PartnerID == sPartnerID && u.UserID == sUserID);
            if (aUser == null && fCreate)
            {
                aUser = new CryKeyFileUserData(sHostID, sPartnerID, sUserID);
                UserDatas.Add(aUser);
            }
            return aUser;
        }

        private void DeriveKey(string sPassword)
        {
            using (var kdf = new Rfc2898DeriveBytes(sPassword, m_vbSalt, Iterations))
            {
                m_vbKey = kdf.GetBytes(32);
                m_vbVerifier = kdf.GetBytes(16);
            }
        }

        private static XmlElement ReadOuter(byte[] vbFile)
        {
            try
            {
                var xmlFile = new XmlDocument();
                using (var stream = new MemoryStream(vbFile))
                {
                    xmlFile.Load(stream);
                }
                var xmlRoot = xmlFile.DocumentElement;
                if (xmlRoot.Name != "CryKeyFile" || !xmlRoot.HasAttribute("Salt") || !xmlRoot.HasAttribute("Verifier") ||
                    !xmlRoot.HasAttribute("IV"))
                    return null;
                return xmlRoot;
            }
            catch (XmlException)
            {
                return null;
            }
        }
    }

    /// <summary>The keys of one EBICS subscriber (host, partner, user) in a key file.</summary>
    public class CryKeyFileUserData
    {
        internal CryKeyFileUserData(string sHostID, string sPartnerID, string sUserID)
        {
            HostID = sHostID;
            PartnerID = sPartnerID;
            UserID = sUserID;
        }

        public string HostID { get; }
        public string PartnerID { get; }
        public string UserID { get; }
        public List<CryKeyFileKey> UserKeys { get; } = new List<CryKeyFileKey>();
    }

    public class CryKeyFileKey
    {
        internal CryKeyFileKey(int nKeyNumber, EbicsSecurityCode nKeyType, string sRsaXml)
        {
            KeyNumber = nKeyNumber;
            KeyType = nKeyType;
            RsaXml = sRsaXml;
        }

        public int KeyNumber { get; }
        public EbicsSecurityCode KeyType { get; }
        internal string RsaXml { get; }
    }
}
