// Stand-in for the Subsembly EBICS client library (no registry serves it): one EBICS subscriber at
// one bank, saved as XML, and the orders it sends (Send for BTU/BTD, SendUserKey = INI,
// SendSystemKeys = HIA, DownloadBankKeys = HPB). Requests go through the given transport (see
// EbicsTransport: a folder-based bank); order data is signed with the user's signature key,
// compressed and encrypted for the bank, downloads are decrypted with the user's encryption key.
using System;
using System.IO;
using System.Text;
using System.Xml;
using Subsembly.EBICS.Request;
using Subsembly.EBICS.Response;
using Subsembly.EBICS.Security;

namespace Subsembly.EBICS
{
    public class EbicsContact
    {
        private int m_nUpdateLevel;

        public EbicsContact(EbicsVersion nVersion)
        {
            Version = nVersion;
        }

        public string ContactName { get; set; }
        public string HostID { get; set; }
        public string HostURL { get; set; }
        public string PartnerID { get; set; }
        public string UserID { get; set; }
        public EbicsVersion Version { get; set; }
        public EbicsSecurityCode SignatureVersion { get; set; }
        public EbicsSecurityCode AuthenticationVersion { get; set; }
        public EbicsSecurityCode EncryptionVersion { get; set; }

        public EbicsSecurityMediumType SecurityMediumType { get; set; }
        public string SecurityMediumID { get; set; }
        public string SecurityMediumClassName { get; set; }

        public EbicsPubKeyInfo BankAuthenticationPubKey { get; set; }
        public EbicsPubKeyInfo BankEncryptionPubKey { get; set; }
        /// <summary>The user's public keys, set once the bank has taken them (INI, HIA).</summary>
        public EbicsPubKeyInfo UserSignaturePubKey { get; private set; }
        public EbicsPubKeyInfo UserAuthenticationPubKey { get; private set; }
        public EbicsPubKeyInfo UserEncryptionPubKey { get; private set; }

        public bool HaveBankKeys => BankAuthenticationPubKey != null && BankEncryptionPubKey != null;

        public bool HaveUserKeys =>
            UserSignaturePubKey != null && UserAuthenticationPubKey != null && UserEncryptionPubKey != null;

        public void BeginUpdate()
        {
            m_nUpdateLevel++;
        }

        public void EndUpdate()
        {
            if (m_nUpdateLevel == 0)
                throw new InvalidOperationException("EndUpdate without BeginUpdate.");
            m_nUpdateLevel--;
        }

        #region XML

        /// <summary>Writes the contact as XML; nVersion is written as the document's format version.</summary>
        public void Save(Stream aStream, EbicsVersion nVersion)
        {
            var xml = new XmlDocument();
            var xmlRoot = (XmlElement)xml.AppendChild(xml.CreateElement("EbicsContact"));
            xmlRoot.SetAttribute("FormatVersion", nVersion.ToString());
            Add(xmlRoot, "ContactName", ContactName);
            Add(xmlRoot, "HostID", HostID);
            Add(xmlRoot, "HostURL", HostURL);
            Add(xmlRoot, "PartnerID", PartnerID);
            Add(xmlRoot, "UserID", UserID);
            Add(xmlRoot, "Version", Version.ToString());
            Add(xmlRoot, "SignatureVersion", SignatureVersion.ToString());
            Add(xmlRoot, "AuthenticationVersion", AuthenticationVersion.ToString());
            Add(xmlRoot, "EncryptionVersion", EncryptionVersion.ToString());
            Add(xmlRoot, "SecurityMediumType", SecurityMediumType.ToString());
            Add(xmlRoot, "SecurityMediumID", SecurityMediumID);
            Add(xmlRoot, "SecurityMediumClassName", SecurityMediumClassName);
            AddKey(xmlRoot, "BankAuthenticationPubKey", BankAuthenticationPubKey);
            AddKey(xmlRoot, "BankEncryptionPubKey", BankEncryptionPubKey);
            AddKey(xmlRoot, "UserSignaturePubKey", UserSignaturePubKey);
            AddKey(xmlRoot, "UserAuthenticationPubKey", UserAuthenticationPubKey);
            AddKey(xmlRoot, "UserEncryptionPubKey", UserEncryptionPubKey);
            var settings = new XmlWriterSettings { Encoding = new UTF8Encoding(false), Indent = true, CloseOutput = false };
            using (var writer = XmlWriter.Create(aStream, settings))
            {
                xml.Save(writer);
            }
        }

        /// <summary>Reads a contact saved by Save; nVersion is taken when the XML names no version.</summary>
        public void Load(Stream aStream, EbicsVersion nVersion)
        {
            var xml = new XmlDocument();
            xml.Load(aStream);
            var xmlRoot = xml.DocumentElement;
            if (xmlRoot == null || xmlRoot.Name != "EbicsContact")
                throw new FormatException("No EBICS contact.");
            ContactName = Get(xmlRoot, "ContactName");
            HostID = Get(xmlRoot, "HostID");
            HostURL = Get(xmlRoot, "HostURL");
            PartnerID = Get(xmlRoot, "PartnerID");
            UserID = Get(xmlRoot, "UserID");
            Version = GetEnum(xmlRoot, "Version", nVersion);
            SignatureVersion = GetEnum(xmlRoot, "SignatureVersion", EbicsSecurityCode.None);
            AuthenticationVersion = GetEnum(xmlRoot, "AuthenticationVersion", EbicsSecurityCode.None);
            EncryptionVersion = GetEnum(xmlRoot, "EncryptionVersion", EbicsSecurityCode.None);
            SecurityMediumType = GetEnum(xmlRoot, "SecurityMediumType", EbicsSecurityMediumType.SMVoid);
            SecurityMediumID = Get(xmlRoot, "SecurityMediumID");
            SecurityMediumClassName = Get(xmlRoot, "SecurityMediumClassName");
            BankAuthenticationPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("BankAuthenticationPubKey"));
            BankEncryptionPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("BankEncryptionPubKey"));
            UserSignaturePubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("UserSignaturePubKey"));
            UserAuthenticationPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("UserAuthenticationPubKey"));
            UserEncryptionPubKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlRoot.SelectSingleNode("UserEncryptionPubKey"));
        }

        private static void Add(XmlElement xmlParent, string sName, string sValue)
        {
            if (sValue != null)
                xmlParent.AppendChild(xmlParent.OwnerDocument.CreateElement(sName)).InnerText = sValue;
        }

        private static void AddKey(XmlElement xmlParent, string sName, EbicsPubKeyInfo aKey)
        {
            aKey?.WriteTo((XmlElement)xmlParent.AppendChild(xmlParent.OwnerDocument.CreateElement(sName)));
        }

        private static string Get(XmlElement xmlParent, string sName)
        {
            return xmlParent.SelectSingleNode(sName)?.InnerText;
        }

        private static T GetEnum<T>(XmlElement xmlParent, string sName, T nDefault) where T : struct
        {
            var s = Get(xmlParent, sName);
            return s == null ? nDefault : (T)Enum.Parse(typeof(T), s);
        }

        #endregion

        #region Orders

        /// <summary>
        /// Sends a BTU (upload) or BTD (download) order. Needs an unlocked medium, the user's keys
        /// known to the bank (INI, HIA) and the bank's keys (HPB, accepted). A download's data
        /// replaces aOrder.OrderData.
        /// </summary>
        public EbicsErrorClass Send(EbicsOrder aOrder, IEbicsSecurityMedium aSecMedium, IEbicsTransport aTransport)
        {
            if (aOrder == null) throw new ArgumentNullException(nameof(aOrder));
            if (aSecMedium == null || aSecMedium.State != EbicsSecurityMediumState.Authenticated)
            {
                aOrder.Trace.Write("The security medium is not unlocked.");
                return EbicsErrorClass.ErrorSecurity;
            }
            if (!HaveUserKeys || !HaveBankKeys)
            {
                aOrder.Trace.Write("The contact is not initialised: INI, HIA and HPB must be done first.");
                return EbicsErrorClass.ErrorParam;
            }
            if (aOrder.Upload && aOrder.OrderData == null)
            {
                aOrder.Trace.Write("The upload order has no data.");
                return EbicsErrorClass.ErrorParam;
            }

            var aRequest = NewRequest(aOrder.AdminOrderType);
            aRequest.Service = aOrder.Service;
            aOrder.OrderParams?.WriteTo(aRequest);
            if (aOrder.Upload)
            {
                var vbData = aOrder.OrderData.ToArray();
                aRequest.SignatureValue = aSecMedium.SignHash(this, SignatureVersion, EbicsCrypto.Sha256(vbData));
                aRequest.OrderData = EbicsCrypto.Encrypt(EbicsCrypto.Compress(vbData), BankEncryptionPubKey, out var vbKey);
                aRequest.TransactionKey = vbKey;
            }
            else
            {
                aRequest.OrderID = aOrder.OrderID;
            }

            var aResponse = Exchange(aOrder, aRequest, aSecMedium, aTransport);
            if (!aOrder.Success)
                return EbicsErrorClass.ErrorBank;

            if (!aOrder.Upload && aResponse.OrderData != null)
            {
                var vbKey = aSecMedium.Decrypt(this, EncryptionVersion, aResponse.TransactionKey);
                aOrder.OrderData = new EbicsDataBuffer(EbicsCrypto.Decompress(EbicsCrypto.Decrypt(aResponse.OrderData, vbKey)));
            }
            return EbicsErrorClass.ErrorNone;
        }

        /// <summary>INI: sends the user's signature key, made on the medium first when it has none.</summary>
        public EbicsOrder SendUserKey(IEbicsSecurityMedium aSecMedium, IEbicsTransport aTransport)
        {
            var aOrder = new EbicsOrder { Upload = true, AdminOrderType = "INI" };
            var aSignatureKey = ProvideUserKey(aSecMedium, SignatureVersion);
            SendKeys(aOrder, aTransport, "Signature", aSignatureKey);
            if (aOrder.Success)
                UserSignaturePubKey = aSignatureKey;
            return aOrder;
        }

        /// <summary>HIA: sends the user's authentication and encryption keys, made on the medium first when it has none.</summary>
        public EbicsOrder SendSystemKeys(IEbicsSecurityMedium aSecMedium, IEbicsTransport aTransport)
        {
            var aOrder = new EbicsOrder { Upload = true, AdminOrderType = "HIA" };
            var aAuthenticationKey = ProvideUserKey(aSecMedium, AuthenticationVersion);
            var aEncryptionKey = ProvideUserKey(aSecMedium, EncryptionVersion);
            SendKeys(aOrder, aTransport, "Authentication", aAuthenticationKey, "Encryption", aEncryptionKey);
            if (aOrder.Success)
            {
                UserAuthenticationPubKey = aAuthenticationKey;
                UserEncryptionPubKey = aEncryptionKey;
            }
            return aOrder;
        }

        /// <summary>HPB: fetches the bank's public keys; they are not taken into the contact here.</summary>
        public EbicsHPBOrder DownloadBankKeys(IEbicsSecurityMedium aSecMedium, IEbicsTransport aTransport)
        {
            var aOrder = new EbicsHPBOrder { AdminOrderType = "HPB" };
            var aResponse = Exchange(aOrder, NewRequest("HPB"), aSecMedium, aTransport);
            if (aOrder.Success)
            {
                aOrder.AuthenticationPubKeyInfo = aResponse.BankAuthenticationPubKey;
                aOrder.EncryptionPubKeyInfo = aResponse.BankEncryptionPubKey;
            }
            return aOrder;
        }

        private EbicsPubKeyInfo ProvideUserKey(IEbicsSecurityMedium aSecMedium, EbicsSecurityCode nCode)
        {
            var aPubKey = aSecMedium.GetPubKey(this, nCode);
            if (aPubKey != null)
                return aPubKey;
            if (!(aSecMedium is IEbicsSecurityMediumPrivKeys aPrivKeys))
                throw new NotSupportedException("The security medium cannot store new keys.");
            var aPrivKey = EbicsPrivKey.Generate(nCode);
            aPrivKeys.StorePrivKey(this, aPrivKey);
            return aPrivKey.GetPubKeyInfo();
        }

        private void SendKeys(EbicsOrder aOrder, IEbicsTransport aTransport, params object[] vKeys)
        {
            var xml = new XmlDocument();
            var xmlRoot = (XmlElement)xml.AppendChild(xml.CreateElement("Keys"));
            for (int i = 0; i < vKeys.Length; i += 2)
                ((EbicsPubKeyInfo)vKeys[i + 1]).WriteTo((XmlElement)xmlRoot.AppendChild(xml.CreateElement((string)vKeys[i])));
            var aRequest = NewRequest(aOrder.AdminOrderType);
            aRequest.OrderData = Encoding.UTF8.GetBytes(xml.OuterXml);
            Exchange(aOrder, aRequest, null, aTransport);
        }

        private EbicsRequest NewRequest(string sOrderType)
        {
            return new EbicsRequest
            {
                Version = Version,
                HostID = HostID,
                PartnerID = PartnerID,
                UserID = UserID,
                OrderType = sOrderType
            };
        }

        /// <summary>Signs the request for authentication (unless aAuthMedium is null), sends it and takes the return codes.</summary>
        private EbicsResponse Exchange(EbicsOrder aOrder, EbicsRequest aRequest, IEbicsSecurityMedium aAuthMedium,
            IEbicsTransport aTransport)
        {
            if (aAuthMedium != null)
                aRequest.AuthSignature = aAuthMedium.SignHash(this, AuthenticationVersion, aRequest.GetAuthDigest());
            var aResponse = EbicsResponse.Parse(aTransport.SendRequest(aOrder.Trace, aRequest.ToXml(), HostURL));
            aOrder.TechnicalReturnCode = EbicsReturnCode.Parse(aResponse.TechnicalReturnCode);
            aOrder.BusinessReturnCode = EbicsReturnCode.Parse(aResponse.BusinessReturnCode);
            if (aResponse.OrderID != null)
                aOrder.OrderID = aResponse.OrderID;
            return aResponse;
        }

        #endregion
    }
}
