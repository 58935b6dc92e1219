using Subsembly.EBICS;
using Subsembly.EBICS.Client;
using Subsembly.EBICS.Request;
using Subsembly.EBICS.Response;
using Subsembly.EBICS.Security;
using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// A response to a command that changes the configuration, such as INI or HIA
    /// </summary>
    public class ConfigurationChangeResponse
    {
        /// <summary>
        /// Timestamp of the operation
        /// </summary>
        public DateTime Timestamp;
        /// <summary>
        /// Subsembly xml configuration of the Ebics connection
        /// </summary>
        public string XmlConfiguration;
        /// <summary>
        /// Encoded security file used by Ebics connection
        /// </summary>
        public byte[] SecurityFile;
    }

    /// <summary>
    /// Response to an UploadHpb order
    /// </summary>
    public class UploadHpbOrderResponse
    {
        /// <summary>
        /// Further data about the bank connection after UploadHpbOrder
        /// </summary>
        public ConfigurationChangeResponse ConfigurationChange;
        /// <summary>
        /// Authentication public key info object for UploadHpbOrder
        /// </summary>
        public EbicsPubKeyInfo AuthenticationPubKeyInfo;
        /// <summary>
        /// Encryption public key info object for UploadHpbOrder
        /// </summary>
        public EbicsPubKeyInfo EncryptionPubKeyInfo;
    }

    /// <summary>
    /// The statement download result, with the bank's optional message id and the raw message
    /// bytes.
    /// </summary>
    public class DownloadFinancialStatementResponse
    {
        /// <summary>
        /// The financial statement message identifier as supplied by the bank.
        /// <para>
        /// The banks are expected to number the financial messages in ascending or
        /// descending order in their EBICS workflow management.  This is an OPTIONAL
        /// field, however, and if no message identifier or an empty string is specified,
        /// we will not include a message identifier element at all.
        /// </para>
        /// </summary>
        public string MessageId;

        /// <summary>
        /// The messages to which the account statement relates.
        /// <para>
        /// If compressed or encrypted, this is the binary form of the message as
        /// returned from the bank.
        /// </para>
        /// </summary>
        public byte[] Message;
    }

    /// <summary>
    /// Represents public key info
    /// </summary>
    public class PublicKeyInfo
    {
        /// <summary>
        /// Public key exponent
        /// </summary>
        public byte[] Exponent;
        /// <summary>
        /// Public key modulus
        /// </summary>
        public byte[] Modulus;
        /// <summary>
        /// Hash (digest).
        /// </summary>
        public byte[] Hash;
        /// <summary>
        /// Version. Currently only A004 is supported.
        /// </summary>
        public PrimeEbicsSecurityCode Version;
        /// <summary>
        /// SHA-256 is the only supported algorithm in the current release.
        /// </summary>
        public string HashAlgorithm;
    }

    /// <summary>
    /// Further data about the bank connection after Ini command
    /// </summary>    
    public class IniInfo
    {
        /// <summary>
        /// Signature key info object for INI
        /// </summary>
        public PublicKeyInfo SignatureKeyInfo;
        /// <summary>
        /// EBICS user id for the connection
        /// </summary>
        public string UserId;
        /// <summary>
        /// EBICS partner id for the connection
        /// </summary>
        public string PartnerId;
    }

    /// <summary>
    /// Further data about the bank connection after Hia command
    /// </summary>    
    public class HiaInfo
    {
        /// <summary>
        /// Awthentification key info object for Hia
        /// </summary>
        public PublicKeyInfo AuthenticationKeyInfo;
        /// <summary>
        /// Encryption key info object for Hia
        /// </summary>
        public PublicKeyInfo EncryptionKeyInfo;
        /// <summary>
        /// EBICS user id for the connection
        /// </summary>
        public string UserId;
        /// <summary>
        /// EBICS partner id for the connection
        /// </summary>
        public string PartnerId;
    }
}
