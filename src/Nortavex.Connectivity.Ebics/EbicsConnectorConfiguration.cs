/*
 * Holds the EBICS connection settings and moves them between three forms: configuration XML read
 * by the string constructor, creator parameters taken by another constructor, and XML written back
 * by BuildXml. The settings are the library XML configuration, security medium bytes, PIN,
 * certificate thumbprint, version, bank name, timestamps and BTF mappings. In memory the PIN is a
 * SecureString; in XML it is stored only RSA-encrypted with the certificate found by thumbprint,
 * so loading needs that certificate's private key and saving needs its public key. The
 * bank-command methods each open a service from EbicsServiceFactory over this instance and then
 * overwrite the changed properties, which persist only if BuildXml is called afterwards.
 * DownloadBankKeys keeps the bank keys in fields until AcceptBankKeys or DeclineBankKeys is
 * called.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using Subsembly.EBICS;

// ReSharper disable JoinDeclarationAndInitializer

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Implementation of <see cref="IEbicsConnectorConfiguration"/>
    /// </summary>
    public class EbicsConnectorConfiguration : IEbicsConnectorConfiguration
    {
        /// <summary>
        /// Written and read as the SecurityMediumId element; when built from creator parameters it
        /// is the medium's file name.
        /// </summary>
        private readonly string securityMediumId;
        /// <summary>
        /// Pending bank keys between DownloadBankKeys and AcceptBankKeys or DeclineBankKeys, with
        /// both null meaning none pending. BuildXml does not write them, so they do not survive a
        /// rebuild of the instance from XML.
        /// </summary>
        private EbicsPubKeyInfo bankAuthenticationPubKeyInfo;
        private EbicsPubKeyInfo bankEncryptionPubKeyInfo;


        #region public API

        /// <summary>
        /// Default constructor
        /// </summary>
        public EbicsConnectorConfiguration()
        {
            // Empty dictionaries let BuildXml iterate the mappings; every other property keeps its
            // default until set.
            OrderTypeMappings = new Dictionary<EbicsOrderType, EbicsBtfParameter>();
            OrderStatusTypeMappings = new Dictionary<EbicsOrderStatusType, EbicsBtfParameter>();
            AccountStatementTypeMappings = new Dictionary<EbicsAccountStatementType, EbicsBtfParameter>();
        }

        /// <summary>
        /// Constructor that builds a new instance by parsing the given configuration XML
        /// </summary>
        /// <param name="ebicsConnectorXml">Configuration XML</param>
        public EbicsConnectorConfiguration(string ebicsConnectorXml)
        {
            // ReSharper disable once ConvertToNullCoalescingCompoundAssignment
            PrimeEbicsVersion? ebicsVersion = null;
            // Held until after the certificate check, because decoding needs that certificate's
            // private key.
            string encodedPin = null;
            var xmlDoc = new XmlDocument();

            // By default
            PaymentOrderStartDate = DateTime.MinValue;

            // Any exception from LoadXml, for malformed or empty text, becomes the same
            // invalid-configuration exception naming the root element, and the original exception
            // is discarded.
            try
            {
                xmlDoc.LoadXml(ebicsConnectorXml);
            }
            catch (Exception)
            {
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration'");
            }

            // Takes the first element with this name anywhere in the document. Indexing an empty
            // XmlNodeList returns null rather than throwing, and the next check relies on that.
            var rootNode = xmlDoc.GetElementsByTagName("EbicsConfiguration")[0];
            if (rootNode == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration'");

            // Each child element sets one value, and a repeated element overwrites the earlier
            // one. Parse errors inside the cases, such as FormatException, propagate unwrapped
            // rather than as the configuration exception.
            foreach (XmlNode node in rootNode.ChildNodes)
            {
                // Lowering with the invariant culture makes the match case-insensitive, so
                // "BankName" and "bankname" are equal; LocalName ignores any namespace prefix.
                string nodeName = node.LocalName.ToLower(CultureInfo.InvariantCulture);

                switch (nodeName)
                {
                    case "subsemblyxmlconfiguration":
                        XmlConfiguration = node.InnerText;
                        break;
                    case "ebicsversion":
                        // Text must be a decimal byte, as BuildXml writes it from the enum's byte
                        // value, and is cast back to PrimeEbicsVersion. Non-numeric text, or a
                        // value above 255, throws from byte.Parse.
                        ebicsVersion = (PrimeEbicsVersion) byte.Parse(node.InnerText);
                        break;
                    case "mappings":
                        ParseMappings(node);
                        break;
                    case "encodedpin":
                        encodedPin = node.InnerText;
                        break;
                    case "certificatethumbprint":
                        CertificateThumbprint = node.InnerText;
                        break;
                    case "securityfile":
                        // Base64 text, matching Convert.ToBase64String in BuildXml.
                        SecurityFile = Convert.FromBase64String(node.InnerText);
                        break;
                    case "securitymediumid":
                        securityMediumId = node.InnerText;
                        break;
                    case "initimestamp":
                        // Must match the pattern exactly, with a 24-hour clock and seconds, which
                        // is the same pattern BuildXml writes.
                        IniTimestamp = DateTime.ParseExact(node.InnerText, "yyyy-MM-dd HH:mm:ss",
                            CultureInfo.InvariantCulture);
                        break;
                    case "hiatimestamp":
                        HiaTimestamp = DateTime.ParseExact(node.InnerText, "yyyy-MM-dd HH:mm:ss",
                            CultureInfo.InvariantCulture);
                        break;
                    case "paymentorderstartdate":
                        // The time part is dropped, so only the calendar day is kept.
                        PaymentOrderStartDate = DateTime.ParseExact(node.InnerText, "yyyy-MM-dd HH:mm:ss",
                            CultureInfo.InvariantCulture).Date;
                        break;
                    case "bankname":
                        BankName = node.InnerText;
                        break;
                    default:
                        // An unknown element fails the whole load, and the message carries the
                        // lowercased element name.
                        throw GetInvalidConfigurationException("Ebics connector", nodeName);
                }
            }

            // Required-element checks run after the loop so element order in the XML does not
            // matter; the first absent element in this sequence is the one reported.
            if (XmlConfiguration == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->SubsemblyXmlConfiguration'");

            // ParseMappings creates all three dictionaries together, so checking this one covers
            // the others. Null means no Mappings element was present, while an empty Mappings
            // element passes.
            if (OrderTypeMappings == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->Mappings'");
            
            if (SecurityFile == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->SecurityFile'");

            if (securityMediumId == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->SecurityMediumId'");

            if (ebicsVersion == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->EbicsVersion'");
            // Unwraps the nullable only after the null check above.
            EbicsVersion = (PrimeEbicsVersion) ebicsVersion;

            if (BankName == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->BankName'");

            if (CertificateThumbprint == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->CertificateThumbprint'");
            
            // The certificate must be found with an accessible private key before the PIN is
            // decrypted with it. Its failures are LocalizableExceptions with their own keys, not
            // the invalid-configuration key.
            CheckCertificate(CertificateThumbprint);

            if (encodedPin == null)
                throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->EncodedPin'");
            // The resulting SecureString is already read-only when assigned.
            Pin = DecodePin(encodedPin, CertificateThumbprint);
        }

        /// <summary>
        /// Constructs a new instance from the provided creator parameters
        /// </summary>
        /// <param name="connectorParams"></param>
        public EbicsConnectorConfiguration(PrimeEbicsConnectorCreatorParams connectorParams)
        {
            // The returned contact XML becomes XmlConfiguration.
            string xmlConfiguration = EbicsContactUtils.CreateContact(connectorParams);

            // The medium file is read from TemporaryFilesDirectoryPath plus Filename and deleted
            // right after, so it can be consumed only once. If ReadAllBytes throws, Delete is not
            // reached and the file remains.
            string filename = Path.Combine(connectorParams.TemporaryFilesDirectoryPath, connectorParams.Filename);
            byte[] securityMediumFile = File.ReadAllBytes(filename);
            File.Delete(filename);

            // No certificate check or PIN encryption happens here; the thumbprint is first used
            // when BuildXml encodes the PIN. IniTimestamp and HiaTimestamp keep their defaults,
            // and the mapping dictionaries are the caller's own instances.
            EbicsVersion = connectorParams.EbicsVersion;
            Pin = connectorParams.Password;
            XmlConfiguration = xmlConfiguration;
            SecurityFile = securityMediumFile;
            OrderTypeMappings = connectorParams.OrderTypeMappings;
            OrderStatusTypeMappings = connectorParams.OrderStatusTypeMappings;
            AccountStatementTypeMappings = connectorParams.AccountStatementTypeMappings;
            securityMediumId = connectorParams.Filename;
            CertificateThumbprint = connectorParams.CertificateThumbprint;
            BankName = connectorParams.BankName;
            PaymentOrderStartDate = connectorParams.PaymentOrderStartDate;
        }

        /// <summary>
        /// Returns a textual presentation of the current state as configuration XML
        /// </summary>
        /// <returns></returns>
        public string BuildXml()
        {
            // Writes the same element names, timestamp pattern, Base64 security file and
            // byte-valued enums that the string constructor reads, so the two round-trip apart
            // from pending bank keys.
            var xmlDoc = new XmlDocument();

            // Root node
            XmlNode rootNode = xmlDoc.CreateElement("EbicsConfiguration");
            xmlDoc.AppendChild(rootNode);

            // Appending elements
            AppendChildNode(xmlDoc, rootNode, "SubsemblyXmlConfiguration", XmlConfiguration);
            AppendChildNode(xmlDoc, rootNode, "EbicsVersion", ((byte)EbicsVersion).ToString());
            AppendChildNode(xmlDoc, rootNode, "CertificateThumbprint", CertificateThumbprint);
            // Requires non-null Pin and CertificateThumbprint and the certificate present in a
            // store. PKCS#1 v1.5 padding is randomized, so EncodedPin differs on every call for
            // the same PIN.
            AppendChildNode(xmlDoc, rootNode, "EncodedPin", EncodePin(Pin, CertificateThumbprint));
            AppendChildNode(xmlDoc, rootNode, "SecurityFile", Convert.ToBase64String(SecurityFile));
            AppendChildNode(xmlDoc, rootNode, "SecurityMediumId", securityMediumId);
            AppendChildNode(xmlDoc, rootNode, "IniTimestamp", IniTimestamp.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            AppendChildNode(xmlDoc, rootNode, "HiaTimestamp", HiaTimestamp.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            // Writes the day at midnight, matching the parser's use of .Date.
            AppendChildNode(xmlDoc, rootNode, "PaymentOrderStartDate", PaymentOrderStartDate.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            AppendChildNode(xmlDoc, rootNode, "BankName", BankName);

            // Mappings trag
            XmlNode mappingNodes = xmlDoc.CreateElement("Mappings");
            rootNode.AppendChild(mappingNodes);

            // Type strings match the parser's switch cases, and keys are written as their byte
            // value; for example, camt053 is written as "2".
            foreach (var pair in OrderTypeMappings)
                AppendMappingNode(xmlDoc, mappingNodes, "order", (byte) pair.Key, pair.Value);
            foreach (var pair in OrderStatusTypeMappings)
                AppendMappingNode(xmlDoc, mappingNodes, "orderstatus", (byte) pair.Key, pair.Value);
            foreach (var pair in AccountStatementTypeMappings)
                AppendMappingNode(xmlDoc, mappingNodes, "accountstatement", (byte) pair.Key, pair.Value);

            return xmlDoc.OuterXml;
        }

        /// <summary>
        /// Sends an INI command to bank and updates the given instance with the received EBICS security parameters
        /// </summary>
        /// <param name="temporaryPath"></param>
        public void SendIniToBank(string temporaryPath)
        {
            // The service is configured from this instance's current state and disposed at the end
            // of the block. Properties change only after UploadIniOrder returns, so a failed call
            // leaves the instance unchanged.
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                ConfigurationChangeResponse changeResponse = service.UploadIniOrder();

                // The response's XmlConfiguration and SecurityFile replace the old ones in memory
                // only.
                IniTimestamp = changeResponse.Timestamp;
                XmlConfiguration = changeResponse.XmlConfiguration;
                SecurityFile = changeResponse.SecurityFile;
            }
        }

        /// <summary>
        /// Sends an HIA command to bank and updates the given instance with the returned EBICS security parameters
        /// </summary>
        /// <param name="temporaryPath"></param>
        public void SendHiaToBank(string temporaryPath)
        {
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                // Same pattern as SendIniToBank, but it records HiaTimestamp instead.
                ConfigurationChangeResponse changeResponse = service.UploadHiaOrder();

                HiaTimestamp = changeResponse.Timestamp;
                XmlConfiguration = changeResponse.XmlConfiguration;
                SecurityFile = changeResponse.SecurityFile;
            }
        }
        
        /// <summary>
        /// In response to an HPB order, downloads the authentication and encryption public keys from the bank
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        /// <returns>The digests of the downloaded authentication and encryption public keys</returns>
        public Tuple<byte[], byte[]> DownloadBankKeys(string temporaryPath)
        {
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                // Configuration and security file are updated at once, while the keys become
                // pending rather than accepted.
                UploadHpbOrderResponse uploadHpbResponse = service.UploadHpbOrder();

                XmlConfiguration = uploadHpbResponse.ConfigurationChange.XmlConfiguration;
                SecurityFile = uploadHpbResponse.ConfigurationChange.SecurityFile;
                bankAuthenticationPubKeyInfo = uploadHpbResponse.AuthenticationPubKeyInfo;
                bankEncryptionPubKeyInfo = uploadHpbResponse.EncryptionPubKeyInfo;

                // Item1 is the authentication key digest and Item2 the encryption key digest.
                return new Tuple<byte[], byte[]>(bankAuthenticationPubKeyInfo.GetPubKeyDigest(false).ToArray(),
                    bankEncryptionPubKeyInfo.GetPubKeyDigest(false).ToArray());
            }
        }

        /// <summary>
        /// Declares that the bank public keys which were downloaded with <see cref="DownloadBankKeys(string)"/>
        /// were accepted and stores them with the current instance
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        public void AcceptBankKeys(string temporaryPath)
        {
            // Both keys must be pending from DownloadBankKeys on this same instance; otherwise
            // InvalidOperationException is thrown.
            if (bankAuthenticationPubKeyInfo != null && bankEncryptionPubKeyInfo != null)
            {
                using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
                {
                    ConfigurationChangeResponse configurationChange =
                        service.AcceptBankKeys(bankAuthenticationPubKeyInfo, bankEncryptionPubKeyInfo);

                    XmlConfiguration = configurationChange.XmlConfiguration;
                    SecurityFile = configurationChange.SecurityFile;
                    // Cleared only after the service call succeeds, so after a failure the keys
                    // stay pending and the call can be repeated.
                    bankAuthenticationPubKeyInfo = null;
                    bankEncryptionPubKeyInfo = null;
                }
            }
            else
            {
                throw new InvalidOperationException("It is not possible to accept bank keys because we have no any");
            }
        }
        
        /// <summary>
        /// Declares that the bank public keys which were downloaded with <see cref="DownloadBankKeys(string)"/>
        /// were by accident not accepted and puts them out of consideration
        /// </summary>
        public void DeclineBankKeys()
        {
            // Makes no bank call and only drops the pending keys; AcceptBankKeys then throws until
            // DownloadBankKeys runs again.
            bankAuthenticationPubKeyInfo = null;
            bankEncryptionPubKeyInfo = null;
        }

        /// <summary>
        /// Not used by core signing service
        /// </summary>
        /// <param name="temporaryPath"></param>
        public IniInfo GetIniInfo(string temporaryPath)
        {
            // Query only: no property of this instance changes here or in GetHiaInfo.
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                return service.GetIniInfo();
            }
        }

        /// <summary>
        /// Not used by core signing service
        /// </summary>
        /// <param name="temporaryPath"></param>
        public HiaInfo GetHiaInfo(string temporaryPath)
        {
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                return service.GetHiaInfo();
            }
        }

        /// <summary>
        /// Applies the specified configuration upgrade to the bank and updates this instance accordingly
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        public void UpdateToH005(string temporaryPath)
        {
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                // EbicsVersion becomes H005 only after the upgrade call returns, together with the
                // new configuration and security file.
                ConfigurationChangeResponse changeResponse = service.UpdateToH005();

                XmlConfiguration = changeResponse.XmlConfiguration;
                SecurityFile = changeResponse.SecurityFile;
                EbicsVersion = PrimeEbicsVersion.H005;
            }
        }

        /// <summary>
        /// Checks whether the configuration changed on our side
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        public string CheckConnectorConfigurationState(string temporaryPath)
        {
            using (var service = EbicsServiceFactory.GetEbicsService(this, temporaryPath))
            {
                // The returned string is passed through unchanged, and nothing on the instance is
                // modified.
                return service.CheckConnectorConfigurationState();
            }
        }

        #endregion


        #region Implementation of IEbicsConnectorConfiguration

        /// <summary>
        /// Gets the Subsembly XML configuration
        /// </summary>
        public string XmlConfiguration
        {
            get; private set;
        }
        
        /// <summary>
        /// Gets the Subsembly security file
        /// </summary>
        public byte[] SecurityFile { get; private set; }

        /// <summary>
        /// Gets the pin
        /// </summary>
        public SecureString Pin
        {
            get; private set;
        }

        /// <summary>
        /// Gets the order type mappings
        /// </summary>
        public Dictionary<EbicsOrderType, EbicsBtfParameter> OrderTypeMappings { get; private set; }

        /// <summary>
        /// Gets the order status type mappings
        /// </summary>
        public Dictionary<EbicsOrderStatusType, EbicsBtfParameter> OrderStatusTypeMappings { get; private set; }

        /// <summary>
        /// Gets the account statement type mappings
        /// </summary>
        public Dictionary<EbicsAccountStatementType, EbicsBtfParameter> AccountStatementTypeMappings { get; private set; }
        
        /// <summary>
        /// Gets the EBICS version
        /// </summary>
        public PrimeEbicsVersion EbicsVersion { get; private set; }

        /// <summary>
        /// Gets the certificate's thumbprint
        /// </summary>
        public string CertificateThumbprint { get; private set; }


        /// <summary>
        /// Gets the date of the latest INI command
        /// </summary>
        public DateTime IniTimestamp { get; private set; }

        /// <summary>
        /// Gets the date of the latest hia command
        /// </summary>
        public DateTime HiaTimestamp { get; private set; }

        /// <summary>
        /// Gets the bank name
        /// </summary>
        public string BankName
        {
            // BankName and PaymentOrderStartDate have public setters; the other properties change
            // only through constructors and the bank-command methods.
            get; set;
        }

        /// <summary>
        /// Sets the date of the first payment order
        /// </summary>
        public DateTime PaymentOrderStartDate { get; set; }

        #endregion


        #region private Methods

        /// <summary>
        /// Searches the personal store of CurrentUser, then of LocalMachine, because
        /// X509Store(StoreLocation) opens the My store. With validOnly false, expired or untrusted
        /// certificates match too. Returns the first match or null.
        /// </summary>
        private X509Certificate2 GetX509Certificate2(string thumbprint)
        {
            var x509Store = new X509Store(StoreLocation.CurrentUser);
            x509Store.Open(OpenFlags.ReadOnly);
            X509Certificate2Collection x509Certificate2Collection =
                x509Store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, false);
            x509Store.Close();

            if (x509Certificate2Collection.Count < 1)
            {
                var x509Store2 = new X509Store(StoreLocation.LocalMachine);
                x509Store2.Open(OpenFlags.ReadOnly);
                x509Certificate2Collection = x509Store2.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, false);
                x509Store2.Close();
            }

            return x509Certificate2Collection.Count > 0 ? x509Certificate2Collection[0] : null;
        }

        /// <summary>
        /// Reverses EncodePin: decodes Base64, RSA-decrypts with the private key using PKCS#1 v1.5
        /// (false means no OAEP), decodes the bytes as UTF-8 and builds a SecureString.
        /// </summary>
        private SecureString DecodePin(string encodedPin, string certificateThumbprint)
        {
            if (encodedPin == null)
            {
                throw new ArgumentNullException(nameof(encodedPin));
            }

            // Invalid Base64 throws FormatException before any certificate lookup.
            byte[] bytes = Convert.FromBase64String(encodedPin);
            byte[] pinBytes = null;
            try
            {
                X509Certificate2 cert = GetX509Certificate2(certificateThumbprint);
                if (cert == null)
                {
                    // The exception message is the text "certificateThumbprint".
                    throw new ArgumentException(nameof(certificateThumbprint));
                }

                // The cast requires the private key to be an RSACryptoServiceProvider, or it
                // throws InvalidCastException. Decrypt throws CryptographicException if the PIN
                // was encrypted for another certificate.
                using(var rsaProvider = (RSACryptoServiceProvider)cert.PrivateKey)
                    pinBytes = rsaProvider.Decrypt(bytes, false);
                char[] pinCharacters = null;
                try
                {
                    pinCharacters = Encoding.UTF8.GetChars(pinBytes);

                    var pin = new SecureString();
                    try
                    {
                        // Characters are appended one at a time so the decrypted PIN is not built
                        // as a managed string here.
                        for (int i = 0; i < pinCharacters.Length; i++)
                        {
                            pin.AppendChar(pinCharacters[i]);
                        }

                        return pin;
                    }
                    finally
                    {
                        // Runs after the return value is evaluated but before the caller receives
                        // it, so the returned SecureString is read-only.
                        pin.MakeReadOnly();
                    }
                }
                finally
                {
                    // The character and byte buffers holding the plaintext PIN are zeroed on every
                    // exit path, including exceptions.
                    if (pinCharacters != null)
                    {
                        Array.Clear(pinCharacters, 0, pinCharacters.Length);
                    }
                }
            }
            finally
            {
                if (pinBytes != null)
                {
                    Array.Clear(pinBytes, 0, pinBytes.Length);
                }
            }
        }

        /// <summary>
        /// Produces the EncodedPin text: the PIN's UTF-8 bytes, RSA-encrypted with the
        /// certificate's public key, as Base64.
        /// </summary>
        private string EncodePin(SecureString pin, string certificateThumbprint)
        {
            if (pin == null)
            {
                throw new ArgumentNullException(nameof(pin));
            }
            if (certificateThumbprint == null)
            {
                throw new ArgumentNullException(nameof(certificateThumbprint));
            }

            IntPtr pinPtr = IntPtr.Zero;
            byte[] pinPtrBytes = null;
            try
            {
                // Copies the SecureString into an unmanaged UTF-16 buffer, then into a string, in
                // order to get its UTF-8 bytes.
                pinPtr = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(pin);
                pinPtrBytes = Encoding.UTF8.GetBytes(System.Runtime.InteropServices.Marshal.PtrToStringUni(pinPtr));

                X509Certificate2 cert = GetX509Certificate2(certificateThumbprint);
                if (cert == null)
                {
                    throw new ArgumentException("CertificateThumbprint");
                }

                byte[] encryptData;
                // Needs only the public key, so encoding works even without private key access.
                // PKCS#1 v1.5 limits the plaintext to the key length in bytes minus 11: for a
                // 2048-bit key that is 256 − 11 = 245 UTF-8 bytes.
                using (var rsaProvider = (RSACryptoServiceProvider)cert.PublicKey.Key)
                    encryptData = rsaProvider.Encrypt(pinPtrBytes, false);

                return Convert.ToBase64String(encryptData);
            }
            finally
            {
                // The unmanaged buffer is zeroed and freed and the byte copy overwritten even when
                // encryption throws.
                if (pinPtr != IntPtr.Zero)
                {
                    System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(pinPtr);
                }
                if (pinPtrBytes != null)
                {
                    for (var i = 0; i < pinPtrBytes.Length; i++)
                    {
                        pinPtrBytes[i] = 0;
                    }

                    pinPtrBytes = null;
                }
            }
        }

        #endregion


        #region Static Methods

        /// <summary>
        /// Checks whether the certificate with the specified thumbprint is available. If this is not the case,
        /// throws an exception
        /// </summary>
        /// <param name="certificateThumbprint"></param>
        public static void CheckCertificate(string certificateThumbprint)
        {
            // A null thumbprint is reported as not found.
            if (certificateThumbprint == null)
            {
                throw new LocalizableException("CertificateNotFound",
                    "There are no certificates in local machine storage with such thumbprint");
            }
            // Repeats GetX509Certificate2's search order, CurrentUser then LocalMachine, because
            // that helper is an instance method and this one is static.
            var x509Store = new X509Store(StoreLocation.CurrentUser);
            x509Store.Open(OpenFlags.ReadOnly);
            X509Certificate2Collection x509Certificate2Collection =
                x509Store.Certificates.Find(X509FindType.FindByThumbprint, certificateThumbprint, false);
            x509Store.Close();

            if (x509Certificate2Collection.Count < 1)
            {
                var x509Store2 = new X509Store(StoreLocation.LocalMachine);
                x509Store2.Open(OpenFlags.ReadOnly);
                x509Certificate2Collection = x509Store2.Certificates.Find(X509FindType.FindByThumbprint, certificateThumbprint, false);
                x509Store2.Close();
            }

            // Three outcomes are checked in order: not found, found without a private key, and
            // private key unreadable. Only the first match is examined.
            if (x509Certificate2Collection.Count == 0)
            {
                throw new LocalizableException("CertificateNotFound",
                    "There are no certificates in local machine storage with such thumbprint");
            }
            else if (x509Certificate2Collection[0].HasPrivateKey == false)
            {
                throw new LocalizableException("CertificateWithoutPrivateKey",
                    "Specified certificate have no private key");

            }
            else
            {
                try
                {
                    // Reads PrivateKey only to prove access and disposes it at once. A
                    // CryptographicException maps to the permission error, while other exceptions,
                    // such as a failed cast, propagate unchanged.
                    using (var key = (RSACryptoServiceProvider) x509Certificate2Collection[0].PrivateKey)
                    {
                    }
                }
                catch (CryptographicException)
                {
                    throw new LocalizableException("CertificatePrivateKeyNoPermission",
                        "Specified certificate private key access denied");
                }
            }
        }

        #endregion


        #region Private Methods

        /// <summary>
        /// Setting InnerText escapes characters such as &lt; and &amp;, so the library XML
        /// configuration is stored as escaped text and read back through InnerText.
        /// </summary>
        private void AppendChildNode(XmlDocument document, XmlNode parent, string tag, string value)
        {
            XmlNode node = document.CreateElement(tag);
            node.InnerText = value;
            parent.AppendChild(node);
        }

        /// <summary>
        /// Writes one Mapping element per dictionary entry, with all BTF values as attributes under
        /// the names ParseMappings reads.
        /// </summary>
        private void AppendMappingNode(XmlDocument document, XmlNode parent, string type, byte ebicsType, EbicsBtfParameter value)
        {
            XmlNode node = document.CreateElement("Mapping");
            AppendAttribute(document, node, "Type", type);
            AppendAttribute(document, node, "EbicsType", ebicsType.ToString());
            AppendAttribute(document, node, "ContainerType", value.ContainerType);
            AppendAttribute(document, node, "MsgName", value.MsgName);
            AppendAttribute(document, node, "MsgVersion", value.MsgVersion);
            AppendAttribute(document, node, "Scope", value.Scope);
            AppendAttribute(document, node, "ServiceName", value.ServiceName);
            AppendAttribute(document, node, "ServiceOption", value.ServiceOption);
            parent.AppendChild(node);
        }

        private void AppendAttribute(XmlDocument document, XmlNode node, string tag, string value)
        {
            XmlAttribute attr = document.CreateAttribute(tag);
            attr.InnerText = value;
            node.Attributes.Append(attr);
        }

        /// <summary>
        /// Returns rather than throws, so callers write throw; SetString fills the placeholders
        /// whose names match the format.
        /// </summary>
        private LocalizableException GetInvalidConfigurationException(string serviceName, string elementName)
        {
            var ex = new LocalizableException("EBillServiceInvalidConfiguration",
                "[{serviceName}] configuration is invalid. [{elementName}] element is empty or invalid");

            ex.LocalizableMessage.SetString("serviceName", serviceName);
            ex.LocalizableMessage.SetString("elementName", elementName);
            return ex;
        }

        /// <summary>
        /// Replaces all three dictionaries, so only the last Mappings element's entries remain.
        /// Every child must be named mapping in any letter case, and since Name is compared, a
        /// prefixed name fails.
        /// </summary>
        private void ParseMappings(XmlNode mappingsNode)
        {
            OrderTypeMappings = new Dictionary<EbicsOrderType, EbicsBtfParameter>();
            OrderStatusTypeMappings = new Dictionary<EbicsOrderStatusType, EbicsBtfParameter>();
            AccountStatementTypeMappings = new Dictionary<EbicsAccountStatementType, EbicsBtfParameter>();

            foreach (XmlNode node in mappingsNode.ChildNodes)
            {
                if (!node.Name.Equals("mapping", StringComparison.InvariantCultureIgnoreCase))
                    throw GetInvalidConfigurationException("Ebics connector", "'EbicsConfiguration->Mappings->" + node.Name + "'");

                try
                {
                    string type = node.Attributes.GetNamedItem("Type").InnerText.ToLower(CultureInfo.InvariantCulture);
                    int? ebicsType = int.Parse(node.Attributes.GetNamedItem("EbicsType").InnerText);
                    // A mapping without MsgName is skipped silently, but only after Type and
                    // EbicsType have been read, so those must still be present and valid.
                    if (node.Attributes.GetNamedItem("MsgName") == null) continue;
                    // The remaining attributes are required. A missing one makes GetNamedItem
                    // return null, and the resulting NullReferenceException becomes the generic
                    // Mapping error below.
                    string contanerType = node.Attributes.GetNamedItem("ContainerType").InnerText;
                    string msgName = node.Attributes.GetNamedItem("MsgName").InnerText;
                    string msgVersion = node.Attributes.GetNamedItem("MsgVersion").InnerText;
                    string scope = node.Attributes.GetNamedItem("Scope").InnerText;
                    string serviceName = node.Attributes.GetNamedItem("ServiceName").InnerText;
                    string serviceOption = node.Attributes.GetNamedItem("ServiceOption").InnerText;

                    var ebicsBtfParameter = new EbicsBtfParameter
                    {
                        ContainerType = contanerType, MsgName = msgName, MsgVersion = msgVersion, Scope = scope,
                        ServiceName = serviceName, ServiceOption = serviceOption
                    };

                    switch (type)
                    {
                        case "order":
                            // Add throws on a duplicate key, such as the same Type and EbicsType
                            // given twice, and that too becomes the generic Mapping error.
                            OrderTypeMappings.Add((EbicsOrderType) (byte) ebicsType,
                                ebicsBtfParameter);
                            break;
                        case "orderstatus":
                            OrderStatusTypeMappings.Add(
                                (EbicsOrderStatusType) (byte) ebicsType, ebicsBtfParameter);
                            break;
                        case "accountstatement":
                            AccountStatementTypeMappings.Add(
                                (EbicsAccountStatementType) (byte) ebicsType, ebicsBtfParameter);
                            break;
                        default:
                            throw GetInvalidConfigurationException("Ebics connector",
                                "'EbicsConfiguration->Mappings->Mapping->Type'");
                    }
                }
                catch (LocalizableException)
                {
                    // The exception from the default case passes through so its more precise
                    // element path survives; any other failure is reported as the generic Mapping
                    // error.
                    throw;
                }
                catch (Exception)
                {
                    throw GetInvalidConfigurationException("Ebics connector",
                        "'EbicsConfiguration->Mappings->Mapping'");
                }
            }
        }
        #endregion
    }
}
