/*
 * Settings object that implements both the import and the export settings interfaces. EShopBase
 * creates it on each load and fills it from the shop row and the configuration XML. Constructor
 * defaults apply wherever the XML leaves a value out.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    using Nortavex.Business;

    public class ConnectorSettings : IImportConnectorSettings, IExportConnectorSettings
    {
        public ConnectorSettings()
        {
            // Duplicate accounts are checked in every case by default, and existing accounts are
            // not ignored.
            IgnoreExistingAccounts = false;
            CheckDuplicateAccounts = CheckDuplicateAccountsMode.Always;
            // The factory's base currency, read when this object is created. It stays in place
            // when the configured currency code cannot be resolved.
            Currency = CurrencyCalculatorFactory.Instance.BaseCurrency;
        }

        #region Implementation of IConnectorSettings

        /// <summary>
        /// Copied from the shop row by ParseSettings, as are CompanySiteId and SalesDocumentBoid.
        /// </summary>
        public long CompanyId
        {
            get;
            set;
        }

        public long CompanySiteId
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IConnectorSettings

        public Currency Currency
        {
            get;
            set;
        }

        #endregion

        public bool IgnoreExistingAccounts
        {
            get;
            set;
        }

        #region Implementation of IConnectorSettings

        public CheckDuplicateAccountsMode CheckDuplicateAccounts
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IExportConnectorSettings

        /// <summary>
        /// Null unless the configuration names a directory that existed when it loaded; the same
        /// holds for ImportTestPath.
        /// </summary>
        public string ExportTestPath
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IImportConnectorSettings

        public string ImportTestPath
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IConnectorSettings

        /// <summary>
        /// Business object id of the sales documents; it comes from the shop row.
        /// </summary>
        public long SalesDocumentBoid
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IConnectorSettings

        /// <summary>
        /// Product ids for shipping, minimum order surcharge and cash on delivery fee; all three
        /// come from the shop row.
        /// </summary>
        public long ShippingCostsProductId
        {
            get;
            set;
        }

        public long MinOrderSurchargesProductId
        {
            get;
            set;
        }

        public long CollectOnDeliveryFeeProductId
        {
            get;
            set;
        }

        #endregion

        #region Implementation of IConnectorSettings

        /// <summary>
        /// BOID.IDENTIFIER ID, which is used to organize procuts in categories (in PhpepperShop).
        /// </summary>
        public long RootProductCategoryIdentifierId
        {
            // Filled through Convert.ToInt32 in EShopBase.ParseSettings, so it only holds values
            // in the Int32 range.
            get;
            set;
        }

        #endregion

        #region Implementation of IExportConnectorSettings

        /// <summary>
        /// Not set by the constructor. ParseConfigurationXml writes None when the element is
        /// absent, but it returns early on empty XML, which leaves the enum's zero value.
        /// </summary>
        public ExportDiscounts ExportDiscounts
        {
            get;
            set;
        }

        public ExportProductReferences ExportProductReferences
        {
            get;
            set;
        }

        #endregion
    }
}
