using Subsembly.EBICS;

namespace Nortavex.Connectivity.Ebics
{
    /// <summary>
    /// The single place where services and configurations are created. The static constructor
    /// registers the library licence before the first service is created.
    /// </summary>
    public static class EbicsServiceFactory
    {
        static EbicsServiceFactory()
        {
            EbicsLicense.SetLicenseToken("EBICS_LICENSE_TOKEN_PLACEHOLDER");
        }
        #region GetEbicsService

        /// <summary>
        /// Returns an instance of <see cref="IEbicsService"/> that is configured with the provided configuration
        /// </summary>
        /// <param name="connector">Ebics connector configuration</param>
        /// <param name="temporaryFilesDirectoryPath">The full path of the directory where temporary files will be stored</param>
        /// <returns>Ebics service object</returns>
        public static IEbicsService GetEbicsService(IEbicsConnectorConfiguration connector, string temporaryFilesDirectoryPath)
        {
            // Every call creates a new service; callers dispose it, as the configuration class
            // does with using.
            return new EbicsService(connector, temporaryFilesDirectoryPath);
        }

        #endregion


        #region GetEbicsConnectorConfiguration

        /// <summary>
        /// Returns an instance of <see cref="IEbicsConnectorConfiguration"/> that is configured with the provided configuration xml
        /// </summary>
        /// <param name="primeEbicsConnectorXml">The configuration xml</param>
        /// <returns></returns>
        public static IEbicsConnectorConfiguration GetEbicsConnectorConfiguration(string primeEbicsConnectorXml)
        {
            return new EbicsConnectorConfiguration(primeEbicsConnectorXml);
        }

        #endregion


        #region GetEbicsService

        /// <summary>
        /// Returns an instance of <see cref="IEbicsService"/> that is configured with the provided configuration xml
        /// </summary>
        /// <param name="primeEbicsConnectorXml">The configuration xml</param>
        /// <param name="temporaryFilesDirectoryPath">The full path of the directory where temporary files will be stored</param>
        /// <returns>Ebics service object</returns>
        public static IEbicsService GetEbicsService(string primeEbicsConnectorXml, string temporaryFilesDirectoryPath)
        {
            // Parsing can throw an invalid-configuration error, and the certificate and PIN checks
            // run here too.
            IEbicsConnectorConfiguration connector = GetEbicsConnectorConfiguration(primeEbicsConnectorXml);

            return GetEbicsService(connector, temporaryFilesDirectoryPath);
        }
        #endregion
    }
}
