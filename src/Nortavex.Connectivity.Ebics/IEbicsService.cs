using Subsembly.EBICS;
using Subsembly.EBICS.Response;
using System;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// Each instance wraps one connection configuration and must be disposed after use.
    /// </summary>
    public interface IEbicsService : IDisposable
    {
        /// <summary>
        /// Uploads the provided data
        /// </summary>
        /// <param name="data">Data to be upload (uncompressed, unencrypted)</param>
        /// <param name="orderType">Operation type</param>
        /// <param name="fileName">Filename of payment order, usually useful for generating ordered order Id. It could be null.</param>
        /// <returns>Order id returned by bank</returns>
        string UploadOrder(byte[] data, EbicsOrderType orderType, string fileName);

        /// <summary>
        /// Download order status by provided order id
        /// </summary>
        /// <param name="orderId">Order id to upload order status from bank</param>
        /// <param name="orderType">Status type (Pain002 for example)</param>
        /// <returns>Array of bytes with uncompressed, unencrypted order status file (encoding is ISO-8859-1)</returns>
        byte[] DownloadOrderStatus(string orderId, EbicsOrderStatusType orderType);

        /// <summary>
        /// Download financial statements
        /// </summary>
        /// <param name="orderType">Statement Type</param>
        /// <param name="fromDate">Start date of period for queried Financial statements</param>
        /// <param name="toDate">Last date of period for queried Financial statements</param>
        /// <returns>Statements</returns>
        DownloadFinancialStatementResponse DownloadFinancialStatement(EbicsAccountStatementType orderType, DateTime fromDate, DateTime toDate);

        /// <summary>
        /// Makes an INI command to the bank
        /// </summary>
        /// <returns></returns>
        ConfigurationChangeResponse UploadIniOrder();

        /// <summary>
        /// Upload an HIA/HPB order
        /// </summary>
        /// <returns></returns>
        ConfigurationChangeResponse UploadHiaOrder();

        /// <summary>
        /// Initiates the downloading of the bank's authentication and encryption public keys. The caller
        /// may, at it's own discretion, verify them by means other than TLS
        /// </summary>
        /// <returns></returns>
        UploadHpbOrderResponse UploadHpbOrder();

        /// <summary>
        /// This method saves the bank's public keys in the EBICS configuration
        /// </summary>
        /// <param name="authenticationPubKeyInfo"></param>
        /// <param name="encryptionPubKeyInfo"></param>
        /// <returns></returns>
        ConfigurationChangeResponse AcceptBankKeys(EbicsPubKeyInfo authenticationPubKeyInfo, EbicsPubKeyInfo encryptionPubKeyInfo);

        /// <summary>
        /// Returns data about the current connection
        /// <para>Note: Probably not relevant for Prime. We provide this method just FYI.</para>
        /// </summary>
        IniInfo GetIniInfo();

        /// <summary>
        /// Returns data about the current connection
        /// <para>Note: Probably not relevant for Prime. We provide this method just FYI.</para>
        /// </summary>
        HiaInfo GetHiaInfo();

        /// <summary>
        /// Applies the EBICS configuration upgrade to the EBICS bank
        /// </summary>
        /// <returns></returns>
        ConfigurationChangeResponse UpdateToH005();

        /// <summary>
        /// Checks whether the configuration changed on our side
        /// </summary>
        string CheckConnectorConfigurationState();
    }
}
