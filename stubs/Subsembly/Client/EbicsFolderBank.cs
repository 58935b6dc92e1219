// Stand-in for the bank that the Subsembly EBICS client talks to (no bank can be had here): a
// bank kept in a folder that a setting names (environment variable SUBSEMBLY_EBICS_BANK_FOLDER or
// app setting Subsembly.EBICS.BankFolder). Layout under that folder:
//   bank/keys.xml                  the bank's own RSA keys (X002, E002), made on first use
//   bank/orderid.txt               the last order number handed out
//   users/<Host>_<Partner>_<User>.xml  the public keys a subscriber sent with INI and HIA
//   upload/<OrderID>_<file name>   every uploaded order, decrypted and decompressed
//   download/<MsgName>/            files waiting for a BTD download of that message name
//                                  (ServiceName when the order names none), served oldest
//                                  name first and then moved to download/<MsgName>/delivered/
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Xml;
using Subsembly.EBICS.Request;
using Subsembly.EBICS.Response;
using Subsembly.EBICS.Security;

namespace Subsembly.EBICS.Client
{
    public class EbicsFolderBank
    {
        public const string FolderVariable = "SUBSEMBLY_EBICS_BANK_FOLDER";
        public const string FolderAppSetting = "Subsembly.EBICS.BankFolder";

        private readonly string m_sFolder;

        public EbicsFolderBank(string sFolder)
        {
            m_sFolder = sFolder;
        }

        /// <summary>The bank folder from the environment variable, else from the app setting; null when neither is set.</summary>
        public static string GetConfiguredFolder()
        {
            var sFolder = Environment.GetEnvironmentVariable(FolderVariable);
            if (string.IsNullOrEmpty(sFolder))
                sFolder = ConfigurationManager.AppSettings[FolderAppSetting];
            return string.IsNullOrEmpty(sFolder) ? null : sFolder;
        }

        public XmlDocument Process(XmlDocument xmlRequest)
        {
            EbicsRequest aRequest;
            try
            {
                aRequest = EbicsRequest.Parse(xmlRequest);
            }
            catch (Exception x) when (x is FormatException || x is ArgumentException || x is NullReferenceException)
            {
                return Answer(EbicsReturnCode.InvalidRequest).ToXml();
            }

            // Only these five order types are served. Others that EBICS defines, such as HKD, HTD
            // or HAA, get UnsupportedOrderType here.
            switch (aRequest.OrderType)
            {
                // INI and HIA are taken without authentication, and a subscriber counts as ready
                // as soon as all three keys are on file. An EBICS bank also waits until the
                // subscriber's initialisation letters have been checked before it accepts
                // authenticated orders.
                case "INI":
                    return StoreUserKeys(aRequest, "Signature").ToXml();
                case "HIA":
                    return StoreUserKeys(aRequest, "Authentication", "Encryption").ToXml();
                case "HPB":
                    return SendBankKeys(aRequest).ToXml();
                case "BTU":
                    return ReceiveOrder(aRequest).ToXml();
                case "BTD":
                    return DeliverOrder(aRequest).ToXml();
                default:
                    return Answer(EbicsReturnCode.UnsupportedOrderType).ToXml();
            }
        }

        private EbicsResponse StoreUserKeys(EbicsRequest aRequest, params string[] vsKeyNames)
        {
            if (aRequest.OrderData == null)
                return Answer(EbicsReturnCode.InvalidRequest);
            var xmlKeys = new XmlDocument();
            xmlKeys.LoadXml(System.Text.Encoding.UTF8.GetString(aRequest.OrderData));
            // A subscriber the folder does not know is created on the spot. An EBICS bank accepts
            // INI and HIA only for subscribers it has set up, and only while they are still new;
            // later it answers with an invalid user state.
            var xmlUser = LoadUser(aRequest) ?? CreateUser();
            foreach (var sName in vsKeyNames)
            {
                var xmlKey = (XmlElement)xmlKeys.DocumentElement.SelectSingleNode(sName);
                if (EbicsPubKeyInfo.ReadFrom(xmlKey)?.ValidateKeys() != true)
                    return Answer(EbicsReturnCode.InvalidRequest);
                // Keys already on file are replaced here, so INI and HIA can be repeated at any
                // time, unlike EBICS, where a subscriber past the new state cannot send them
                // again.
                var xmlOld = xmlUser.DocumentElement.SelectSingleNode(sName);
                if (xmlOld != null) xmlUser.DocumentElement.RemoveChild(xmlOld);
                xmlUser.DocumentElement.AppendChild(xmlUser.ImportNode(xmlKey, true));
            }
            Directory.CreateDirectory(Path.Combine(m_sFolder, "users"));
            xmlUser.Save(UserPath(aRequest));
            return Answer(EbicsReturnCode.Ok);
        }

        private EbicsResponse SendBankKeys(EbicsRequest aRequest)
        {
            var sFailure = Authenticate(aRequest, out _);
            if (sFailure != null)
                return Answer(sFailure);
            var vaKeys = LoadBankKeys();
            return new EbicsResponse
            {
                TechnicalReturnCode = EbicsReturnCode.Ok,
                BankAuthenticationPubKey = vaKeys[0].GetPubKeyInfo(),
                BankEncryptionPubKey = vaKeys[1].GetPubKeyInfo()
            };
        }

        private EbicsResponse ReceiveOrder(EbicsRequest aRequest)
        {
            var sFailure = Authenticate(aRequest, out var xmlUser);
            if (sFailure != null)
                return Answer(sFailure);
            if (aRequest.OrderData == null || aRequest.TransactionKey == null)
                return Answer(EbicsReturnCode.InvalidRequest);

            var vbTransactionKey = LoadBankKeys()[1].Decrypt(aRequest.TransactionKey);
            var vbData = EbicsCrypto.Decompress(EbicsCrypto.Decrypt(aRequest.OrderData, vbTransactionKey));
            var aSignatureKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlUser.DocumentElement.SelectSingleNode("Signature"));
            if (!EbicsCrypto.VerifyHash(aSignatureKey, EbicsCrypto.Sha256(vbData), aRequest.SignatureValue))
                return new EbicsResponse { TechnicalReturnCode = EbicsReturnCode.Ok, BusinessReturnCode = EbicsReturnCode.SignatureVerificationFailed };

            var sOrderID = NextOrderID();
            var sName = Path.GetFileName(aRequest.FileName ?? "");
            if (sName.Length == 0)
                sName = FolderName(aRequest.Service);
            var sUploadFolder = Path.Combine(m_sFolder, "upload");
            Directory.CreateDirectory(sUploadFolder);
            File.WriteAllBytes(Path.Combine(sUploadFolder, sOrderID + "_" + sName), vbData);
            return new EbicsResponse
            {
                TechnicalReturnCode = EbicsReturnCode.Ok,
                BusinessReturnCode = EbicsReturnCode.Ok,
                OrderID = sOrderID
            };
        }

        private EbicsResponse DeliverOrder(EbicsRequest aRequest)
        {
            var sFailure = Authenticate(aRequest, out var xmlUser);
            if (sFailure != null)
                return Answer(sFailure);

            var sFolder = Path.Combine(m_sFolder, "download", FolderName(aRequest.Service));
            var sFile = Directory.Exists(sFolder)
                ? Directory.GetFiles(sFolder).OrderBy(s => s, StringComparer.Ordinal).FirstOrDefault()
                : null;
            if (sFile == null)
                return Answer(EbicsReturnCode.NoDownloadDataAvailable);

            var aEncryptionKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlUser.DocumentElement.SelectSingleNode("Encryption"));
            var vbCrypt = EbicsCrypto.Encrypt(EbicsCrypto.Compress(File.ReadAllBytes(sFile)), aEncryptionKey, out var vbKey);
            var sDelivered = Path.Combine(sFolder, "delivered");
            Directory.CreateDirectory(sDelivered);
            // The file is moved to delivered/ as soon as it goes out, and the answer already
            // carries DownloadPostprocessDone. In EBICS the bank keeps download data until the
            // client sends a receipt, and it gives that code only in answer to the receipt.
            File.Move(sFile, Path.Combine(sDelivered, Path.GetFileName(sFile)));
            return new EbicsResponse
            {
                TechnicalReturnCode = EbicsReturnCode.DownloadPostprocessDone,
                BusinessReturnCode = EbicsReturnCode.Ok,
                OrderID = NextOrderID(),
                TransactionKey = vbKey,
                OrderData = vbCrypt
            };
        }

        /// <summary>
        /// Null when the subscriber is known with all three keys and the authentication signature
        /// verifies; else the return code to answer with.
        /// </summary>
        private string Authenticate(EbicsRequest aRequest, out XmlDocument xmlUser)
        {
            var xmlKnown = xmlUser = LoadUser(aRequest);
            if (xmlKnown == null || new[] { "Signature", "Authentication", "Encryption" }
                    .Any(s => xmlKnown.DocumentElement.SelectSingleNode(s) == null))
                return EbicsReturnCode.InvalidUserOrUserState;
            var aKey = EbicsPubKeyInfo.ReadFrom((XmlElement)xmlUser.DocumentElement.SelectSingleNode("Authentication"));
            if (!EbicsCrypto.VerifyHash(aKey, aRequest.GetAuthDigest(), aRequest.AuthSignature))
                return EbicsReturnCode.AuthenticationFailed;
            return null;
        }

        private static EbicsResponse Answer(string sTechnicalReturnCode)
        {
            return new EbicsResponse { TechnicalReturnCode = sTechnicalReturnCode };
        }

        private static string FolderName(EbicsService aService)
        {
            var sName = aService?.MsgName ?? aService?.ServiceName ?? "order";
            return string.Concat(sName.Select(c => Path.GetInvalidFileNameChars().Contains(c) ? '_' : c));
        }

        private string UserPath(EbicsRequest aRequest)
        {
            return Path.Combine(m_sFolder, "users", $"{aRequest.HostID}_{aRequest.PartnerID}_{aRequest.UserID}.xml");
        }

        private XmlDocument LoadUser(EbicsRequest aRequest)
        {
            var sPath = UserPath(aRequest);
            if (!File.Exists(sPath)) return null;
            var xmlUser = new XmlDocument();
            xmlUser.Load(sPath);
            return xmlUser;
        }

        private static XmlDocument CreateUser()
        {
            var xmlUser = new XmlDocument();
            xmlUser.AppendChild(xmlUser.CreateElement("Subscriber"));
            return xmlUser;
        }

        /// <summary>[0] authentication (X002), [1] encryption (E002); made and stored on first use.</summary>
        private EbicsPrivKey[] LoadBankKeys()
        {
            var sPath = Path.Combine(m_sFolder, "bank", "keys.xml");
            var xmlKeys = new XmlDocument();
            if (File.Exists(sPath))
            {
                xmlKeys.Load(sPath);
                return new[]
                {
                    new EbicsPrivKey(EbicsSecurityCode.X002, xmlKeys.DocumentElement.SelectSingleNode("Authentication").InnerText),
                    new EbicsPrivKey(EbicsSecurityCode.E002, xmlKeys.DocumentElement.SelectSingleNode("Encryption").InnerText)
                };
            }

            var vaKeys = new[] { EbicsPrivKey.Generate(EbicsSecurityCode.X002), EbicsPrivKey.Generate(EbicsSecurityCode.E002) };
            var xmlRoot = xmlKeys.AppendChild(xmlKeys.CreateElement("BankKeys"));
            xmlRoot.AppendChild(xmlKeys.CreateElement("Authentication")).InnerText = vaKeys[0].RsaXml;
            xmlRoot.AppendChild(xmlKeys.CreateElement("Encryption")).InnerText = vaKeys[1].RsaXml;
            Directory.CreateDirectory(Path.GetDirectoryName(sPath));
            xmlKeys.Save(sPath);
            return vaKeys;
        }

        /// <summary>EBICS order IDs: a letter and three base-36 digits, counted up per bank folder.</summary>
        private string NextOrderID()
        {
            var sPath = Path.Combine(m_sFolder, "bank", "orderid.txt");
            Directory.CreateDirectory(Path.GetDirectoryName(sPath));
            int nNumber = File.Exists(sPath) ? int.Parse(File.ReadAllText(sPath).Trim()) + 1 : 1;
            File.WriteAllText(sPath, nNumber.ToString());
            const string sDigits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";
            var vc = new char[4];
            int n = nNumber % (26 * 36 * 36 * 36);
            for (int i = 3; i > 0; i--, n /= 36)
                vc[i] = sDigits[n % 36];
            vc[0] = (char)('A' + n);
            return new string(vc);
        }
    }
}
