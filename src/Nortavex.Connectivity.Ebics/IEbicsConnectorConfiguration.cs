using System;
using System.Collections.Generic;
using System.Security;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// This interface can be used to configure the <see cref="EbicsService"/>
    /// </summary>
    public interface IEbicsConnectorConfiguration
    {
        /// <summary>
        /// Subsembly XML configuration
        /// </summary>
        string XmlConfiguration { get; }

        /// <summary>
        /// Subsembly security file
        /// </summary>
        byte[] SecurityFile { get; }

        /// <summary>
        /// EBICS pin
        /// </summary>
        SecureString Pin { get; }

        /// <summary>
        /// Specifies the mapping between <see cref="EbicsOrderType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        Dictionary<EbicsOrderType, EbicsBtfParameter> OrderTypeMappings { get; }

        /// <summary>
        /// Specifies the mapping between <see cref="EbicsOrderStatusType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        Dictionary<EbicsOrderStatusType, EbicsBtfParameter> OrderStatusTypeMappings { get; }

        /// <summary>
        /// Specifies the mapping between <see cref="EbicsAccountStatementType"/> and <see cref="EbicsBtfParameter"/>
        /// </summary>
        Dictionary<EbicsAccountStatementType, EbicsBtfParameter> AccountStatementTypeMappings { get; }

        /// <summary>
        /// EBICS version (H003-H005)
        /// </summary>
        PrimeEbicsVersion EbicsVersion { get; }

        /// <summary>
        /// Certificate's thumbprint
        /// </summary>
        string CertificateThumbprint { get; }

        /// <summary>
        /// Gets the date of the latest INI command
        /// </summary>
        DateTime IniTimestamp { get; }

        /// <summary>
        /// Gets the date of the latest hia command
        /// </summary>
        DateTime HiaTimestamp { get; }

        /// <summary>
        /// Gets the bank name
        /// </summary>
        string BankName { get; set; }

        /// <summary>
        /// Sets the date of the first payment order
        /// </summary>
        DateTime PaymentOrderStartDate { get; set; }

        /// <summary>
        /// Returns a textual presentation of the current state as configuration XML
        /// </summary>
        /// <returns></returns>
        string BuildXml();

        /// <summary>
        /// Sends an INI command to bank and updates the given instance with the received EBICS security parameters
        /// </summary>
        /// <param name="temporaryPath">The full path of the directory where temporary files will be stored</param>
        void SendIniToBank(string temporaryPath);

        /// <summary>
        /// Sends an HIA command to bank and updates the given instance with the returned EBICS security parameters
        /// </summary>
        /// <param name="temporaryPath">The full path of the directory where temporary files will be stored</param>
        void SendHiaToBank(string temporaryPath);

        /// <summary>
        /// In response to an HPB order, downloads the authentication and encryption public keys from the bank
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        /// <returns>The digests of the downloaded authentication and encryption public keys</returns>
        Tuple<byte[], byte[]> DownloadBankKeys(string temporaryPath);

        /// <summary>
        /// Declares that the bank public keys which were downloaded with <see cref="DownloadBankKeys(string)"/>
        /// were accepted and stores them with the current instance
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        void AcceptBankKeys(string temporaryPath);
        
        /// <summary>
        /// Declares that the bank public keys which were downloaded with <see cref="DownloadBankKeys(string)"/>
        /// were by accident not accepted and puts them out of consideration
        /// </summary>
        void DeclineBankKeys();

        /// <summary>
        /// Returns data about the current connection
        /// <para>Note: Probably not used by Prime. We provide this method FYI.</para>
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        IniInfo GetIniInfo(string temporaryPath);

        /// <summary>
        /// Returns data about the current connection
        /// <para>Note: Probably not used by Prime. We provide this method just FYI.</para>
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        HiaInfo GetHiaInfo(string temporaryPath);

        /// <summary>
        /// Applies the specified configuration upgrade to the bank and updates this instance accordingly
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        void UpdateToH005(string temporaryPath);

        /// <summary>
        /// Checks whether the configuration changed on our side
        /// </summary>
        /// <param name="temporaryPath">Path where temporary files will be stored</param>
        string CheckConnectorConfigurationState(string temporaryPath);
    }
}
