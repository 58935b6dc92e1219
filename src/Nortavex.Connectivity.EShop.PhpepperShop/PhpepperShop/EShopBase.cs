/*
 * Base class for shop connectors. It reads one active connector record and its two active
 * connector users from the database, and uses them to fill a settings object, open a file client
 * and a command client, and load field mappings. Subclasses must call Initialize before
 * GetConnector, because the connector helper is assigned only as the last step of a successful
 * load. Configuration faults are raised as ArgumentException and Initialize turns them into one
 * localizable error. Progress is reported to subscribers through an event.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Security;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using Diagnostics;
    using Diagnostics.Extensions;
    using Nortavex.Business;
    using Connection;
    using Mapping;
    using Settings;
    using Nortavex.Connectivity.EShop.PhpepperShop;

    #endregion

    public abstract class EShopBase
    {
        #region Fields

        /// <summary>
        /// Taken from Portal.CurrentInstance in the constructor. Every database query and item open
        /// in this class goes through it.
        /// </summary>
        protected Portal m_Portal;
        /// <summary>
        /// Null until LoadConnectorConfiguration reaches its mapping step. It is built with the
        /// default mappings first, and the connector's mapping XML is then parsed over them.
        /// </summary>
        protected MappingRepository m_MappingRepository;
        /// <summary>
        /// Static, so every instance of every subclass writes to this one trace source.
        /// SalesDocumentResolver creates a source with the same name, so both are configured by the
        /// same listener settings.
        /// </summary>
        protected static TraceSource ts = new TraceSource("Connectivity.EShop");


        /// <summary>
        /// Assigned only after every other load step has succeeded. If any earlier step throws,
        /// this stays null and GetConnector refuses to hand out a half-built connector.
        /// </summary>
        protected EShopConnectorHelper m_Connector;

        #endregion

        #region Properties

        /// <summary>
        /// Replaced by a new instance on each load, so values from an earlier load never carry
        /// over.
        /// </summary>
        protected ConnectorSettings Settings
        {
            get;
            private set;
        }

        /// <summary>
        /// Set from the constructor argument and set again from the loaded row. The query filters
        /// on this id, so the value does not change.
        /// </summary>
        public long ConnectorId
        {
            get;
            private set;
        }

        /// <summary>
        /// Stays 0 until a configuration load has succeeded.
        /// </summary>
        public long ShopId
        {
            get;
            private set;
        }

        protected Portal Portal
        {
            get { return m_Portal; }
        }


        #endregion

        #region Constructors

        /// <summary>
        /// Does no database work here. All configuration is read later, in Initialize.
        /// </summary>
        public EShopBase(long connectorId)
        {
            m_Portal = Portal.CurrentInstance;
            ConnectorId = connectorId;
        }

        #endregion

        #region Events

        /// <summary>
        /// Raised synchronously on the calling thread by the ProgressChanged overloads.
        /// </summary>
        public event EventHandler<ProgressEventArgs> OnProgressChanged;

        #endregion

        #region Methods

        /// <summary>
        /// ArgumentException is the signal for a configuration fault, including malformed XML,
        /// which the loader rewraps. It is logged and replaced by a LocalizableException that
        /// carries the original message. LocalizableException passes through unchanged, and any
        /// other exception is logged and rethrown.
        /// </summary>
        public virtual void Initialize()
        {
            try
            {
                LoadConnectorConfiguration(ConnectorId);
            }
            catch (ArgumentException ex)
            {
                ts.Error1(ex, "Connector initialization failed due to error in configuration");
                // The {Message} placeholder is filled on the next line with the text of the
                // configuration error.
                LocalizableException ue = new LocalizableException("EShopConnectorConfigurationError", "eShop connector is not configured properly: [{Message}]. Check portal log for further details.");
                ue.LocalizableMessage.SetString("Message", ex.Message);
                throw ue;
            }
            catch (LocalizableException)
            {
                // Passes through without a second log entry, and keeps its original stack trace.
                throw;
            }
            catch (Exception ex)
            {
                ts.Error1(ex, "Connector initialization failed due to an unexpected error");
                // A bare throw keeps the original stack trace of the unexpected error.
                throw;
            }            
        }

        /// <summary>
        /// Throw LocalizableException with error statement of executed task
        /// </summary>
        protected void ErrorOnExecute(string tmpErrFilePath, string queryType, string fileExtension)
        {
            // Reads the whole error file and shows at most its first 100 characters; a
            // 250-character error shows characters 0 to 99. The method never returns normally and
            // always ends by throwing.
            var error = File.ReadAllText(tmpErrFilePath);
            if (error.Length > 100)
                error = error.Substring(0, 100);
            var ex = new LocalizableException("EShopExecuteDataError", "During execution an error occured: [{Message}]. Check portal log for further details.");
            ex.LocalizableMessage.SetString("Message", error);
            throw ex;
        }

        /// <exception cref="InvalidOperationException">Connector is not initialized</exception>
        protected EShopConnectorHelper GetConnector()
        {
            // Null until LoadConnectorConfiguration has finished, so calling this before
            // Initialize, or after a failed Initialize, throws.
            if (m_Connector == null)
            {
                throw new InvalidOperationException("Connector is not initialized");
            }
            return m_Connector;
        }

        /// <summary>
        /// Both selects run in one script. The second select's ForEach placeholder expands to the
        /// connector ids returned by the first, so it depends on the first running before it. The
        /// checks that follow require exactly one connector row and exactly two active users.
        /// </summary>
        protected virtual void LoadConnectorConfiguration(long connectorId)
        {
            Table tbConnectors = null;
            Table tbConnectorsUsers = null;
            using (var script = Portal.CreateDBScript())
            {
                // The business object id is looked up from a fixed GUID. The numeric connectorId
                // is formatted straight into the SQL text.
                script.AddSelect("connectors", String.Format(
                   @"SELECT * FROM terpExternalConnectors 
JOIN terpEShopConnectors ON ExternalConnector_ID = EShopConnector_ID
JOIN terpShops ON Shop_ID = EShopConnector_Shop_ID
WHERE ExternalConnector_Active = 1 AND ExternalConnector_BOID = {0}
AND ExternalConnector_ID = {1}",
Portal.GetItemIDbyGUID("a73a2d87-61ff-4886-a785-3a0fbb248ebd"), connectorId));
                script.AddSelect("connectorusers", @"SELECT ExternalConnectorUser_ID, ExternalConnectorUser_BOID FROM terpExternalConnectorsUsers 
                            WHERE ExternalConnectorUser_Active = 1 AND ExternalConnectorUser_ExternalConnector_ID IN ([{ForEach.ResultSet.connectors.ExternalConnector_ID}])");

                // Both tables are taken from the result set inside the using block, before the
                // script is disposed.
                var rs = script.Execute();
                tbConnectors = rs.GetTable("connectors");
                tbConnectorsUsers = rs.GetTable("connectorusers");
            }

            // Zero rows means the connector is inactive, has no shop or eShop row, or does not
            // exist. More than one row from the joins is rejected the same way.
            if (tbConnectors == null || tbConnectors.RowCount == 0)
            {
                throw new ArgumentException("There is no PhpPepperShop connector in Prime");
            }
            if (tbConnectors.RowCount > 1)
            {
                throw new ArgumentException("There is more than one PhpPepperShop connector in Prime");
            }

            // One user must be the FTP user and the other the HTTP user. One active user, or
            // three, fails here.
            if (tbConnectorsUsers == null || tbConnectorsUsers.RowCount != 2)
            {
                throw new ArgumentException("PhpPepperShop connector user count is not equal 2");
            }

            string ftpUserName = null;
            var ftpPassword = new SecureString();
            string httpUserName = null;
            var httpPassword = new SecureString();

            // Each user item is opened read-only, and the finally block closes it even when a
            // duplicate-role check throws.
            for (int i = 0; i < tbConnectorsUsers.RowCount; i++)
            {
                OblaTec.BusinessSuite.BusinessSuiteBase b = null;
                try
                {
                    b = (OblaTec.BusinessSuite.BusinessSuiteBase)m_Portal.OpenItem(
                        Convert.ToInt64(tbConnectorsUsers.GetValue(i, "ExternalConnectorUser_ID")),
                        Convert.ToInt64(tbConnectorsUsers.GetValue(i, "ExternalConnectorUser_BOID")),
                        OblaTec.BusinessSuite.BusinessSuiteBase.OpenStyle.OpenReadOnly
                        );

                    // CustomBit01 set to true marks the FTP user, and false marks the HTTP user. A
                    // second user with the same flag throws. So with exactly two rows, both user
                    // names are set once the loop ends.
                    if (Convert.ToBoolean(b.Properties["ExternalConnectorUser_CustomBit01"].Value))
                    {
                        if (ftpUserName != null)
                        {
                            throw new ArgumentException("PhpPepperShop connector both users are settled as ftp");
                        }
                        ftpUserName = Convert.ToString(b.Properties["ExternalConnectorUser_Username"].Value);
                        var password = b.DecryptPasswordProperty("ExternalConnectorUser_PasswordEncrypted",
                                                                 "ExternalConnectorUser_PasswordSalt", true);
                        foreach (char t in password)
                        {
                            ftpPassword.AppendChar(t);
                        }
                        // The secure string is sealed after the decrypted characters are copied.
                        // The duplicate check above ensures each secure string is filled only
                        // once.
                        ftpPassword.MakeReadOnly();
                    }
                    else
                    {
                        if (httpUserName != null)
                        {
                            throw new ArgumentException("PhpPepperShop connector both users are settled as http");
                        }
                        httpUserName = Convert.ToString(b.Properties["ExternalConnectorUser_Username"].Value);
                        var password = b.DecryptPasswordProperty("ExternalConnectorUser_PasswordEncrypted",
                                                                 "ExternalConnectorUser_PasswordSalt", true);
                        foreach (char t in password)
                        {
                            httpPassword.AppendChar(t);
                        }
                        httpPassword.MakeReadOnly();
                    }
                }
                finally
                {
                    if (b != null)
                    {
                        b.Close();
                    }
                }
            }


            // URL02 is the HTTP command endpoint and URL01 is the FTP file endpoint. They pair
            // with the credentials read above.
            var httpUrl = Convert.ToString(tbConnectors.GetValue("ExternalConnector_URL02"));
            var ftpUrl = Convert.ToString(tbConnectors.GetValue("ExternalConnector_URL01"));

            ConnectorId = Convert.ToInt64(tbConnectors.GetValue("ExternalConnector_ID"));
            ShopId = Convert.ToInt64(tbConnectors.GetValue("EShopConnector_Shop_ID"));

            // Created before ParseSettings and ParseConfigurationXml, which both write into it.
            // Constructor defaults remain wherever the XML leaves a value out.
            Settings = new ConnectorSettings();
            ParseSettings(tbConnectors);
            // XmlException is rewrapped as ArgumentException so that Initialize reports it as a
            // configuration error.
            try
            {
                var configurationXml = Convert.ToString(tbConnectors.GetValue("ExternalConnector_ParamsXML"));
                ParseConfigurationXml(configurationXml);
            }
            catch (System.Xml.XmlException ex)
            {
                throw new ArgumentException("PhpPepperShop connector configuration xml is not correct: " + ex.Message);
            }

            // Both clients come from the container and are connected before the helper is built.
            // Connection failures that are neither ArgumentException nor LocalizableException
            // reach the general handler in Initialize, where they are logged and rethrown.
            IShopFileClient f = ContainerFactory.GetItem<IShopFileClient>(null);
            f.Connect(ftpUrl, ftpUserName, ftpPassword);

            IShopCommandClient c = ContainerFactory.GetItem<IShopCommandClient>(null);
            c.Connect(httpUrl, httpUserName, httpPassword);

            var connector = new EShopConnectorHelper(f, c);

            // Defaults load first, and the connector's mapping XML is then parsed with the flag
            // set to true on top of them. Changing this order would change which definition a
            // mapping ends up with.
            m_MappingRepository = new MappingRepository(Settings);
            m_MappingRepository.LoadDefaultMappings();
            try
            {
                var mappingsXml = Convert.ToString(tbConnectors.GetValue("ExternalConnector_ConfigXML"));
                m_MappingRepository.Parse(mappingsXml, true);
            }
            catch (System.Xml.XmlException ex)
            {
                throw new ArgumentException("PhpPepperShop connector mapping xml is not correct: " + ex.Message);
            }
            // Assigned last, so GetConnector only ever returns a connector whose settings and
            // mappings are fully loaded.
            m_Connector = connector;
        }

        /// <summary>
        /// Reads the shop and eShop columns of the single joined row. The root category identifier
        /// goes through Convert.ToInt32, so its value has to fit in Int32.
        /// </summary>
        protected virtual void ParseSettings(Table tbConnectors)
        {
            Settings.CompanyId = Convert.ToInt64(tbConnectors.GetValue("Shop_Company_ID"));
            Settings.CompanySiteId = Convert.ToInt64(tbConnectors.GetValue("Shop_CompanySite_ID"));
            Settings.SalesDocumentBoid = Convert.ToInt64(tbConnectors.GetValue("Shop_SalesDocument_BusinessObject_ID"));

            Settings.ShippingCostsProductId = Convert.ToInt64(tbConnectors.GetValue("Shop_ShippingCosts_Product_ID"));
            Settings.MinOrderSurchargesProductId = Convert.ToInt64(tbConnectors.GetValue("Shop_MinOrderSurcharges_Product_ID"));
            Settings.CollectOnDeliveryFeeProductId = Convert.ToInt64(tbConnectors.GetValue("Shop_CollectOnDeliveryFee_Product_ID"));
            Settings.RootProductCategoryIdentifierId = Convert.ToInt32(tbConnectors.GetValue("EShopConnector_ProductCategory_Identifier_Dimension_ID"));
        }

        /// <summary>
        /// Null or empty XML keeps every constructor default. Otherwise the root element must be
        /// named Connector, and any child element outside the known list is fatal: for example, a
        /// Foo child makes this throw a message listing Foo. Bad values in known elements are only
        /// logged as warnings, and the earlier value is kept.
        /// </summary>
        protected virtual void ParseConfigurationXml(string s)
        {
            if (String.IsNullOrEmpty(s)) return;

            var doc = System.Xml.Linq.XDocument.Parse(s);
            if (doc.Root == null || String.Compare(doc.Root.Name.LocalName, "Connector") != 0)
            {
                throw new ArgumentException("Connector configuration has no [Connector] root element");
            }

            var ignoreExistingAccounts = "IgnoreExistingAcconts"; // For legacy configurations
            var predefinedItems = new List<string>
                                      {
                                          "Currency",
                                          "IgnoreExistingAccounts",
                                          "CheckDuplicateAccounts",
                                          "ExportDiscounts",
                                          "ExportProductReferences",
                                          "ExportTestPath",
                                          "ImportTestPath",
                                          ignoreExistingAccounts
                                      };
            // Compares local names only, so namespaces are ignored. Except also yields each
            // unknown name once, even when it appears several times.
            var unknown = doc.Root.Elements().Select(x => x.Name.LocalName).Except(predefinedItems);
            if (unknown.Any())
            {
                String m = "Connector configuration has unknown elements: " + String.Join(" ,", unknown.ToArray());
                ts.TraceEvent(TraceEventType.Critical, 1, m);
                throw new ArgumentException(m);
            }

            var currencyElement = doc.Root.Element("Currency");
            // When the currency lookup fails, only a warning is logged, and Settings.Currency
            // keeps the base currency set by the ConnectorSettings constructor.
            if (currencyElement != null && !String.IsNullOrEmpty(currencyElement.Value))
            {
                try
                {
                    Settings.Currency = CurrencyCalculatorFactory.Instance.GetCurrency(currencyElement.Value);
                }
                catch (Exception ex)
                {
                    ts.TraceEvent(
                        TraceEventType.Warning,
                        1,
                        "Failed to parse currency configuration setting. Value [" + currencyElement.Value +
                        "] does not match any currency code: [" +
                        ex.Message + "]");
                }
            }

            // If both spellings are present, the current element name wins and the legacy element
            // is ignored.
            var ignoreExistingAccountsElement = doc.Root.Element("IgnoreExistingAccounts");
            if (ignoreExistingAccountsElement == null)
            {
                // Fall back to the legacy setting
                ignoreExistingAccountsElement = doc.Root.Element(ignoreExistingAccounts);
            }
            if (ignoreExistingAccountsElement != null && !String.IsNullOrEmpty(ignoreExistingAccountsElement.Value))
            {
                bool b = false;
                // Boolean.TryParse accepts only true or false, in any letter case and with
                // surrounding whitespace. Values such as 1 or yes log a warning and leave the
                // default of false.
                if (Boolean.TryParse(ignoreExistingAccountsElement.Value, out b))
                {
                    Settings.IgnoreExistingAccounts = b;
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Warning, 1,
                                  "Failed to parse IgnoreExistingAccounts configuration setting. Boolean value expected. Actual: [{0}]",
                                  ignoreExistingAccountsElement.Value);
                }
            }

            var exportTestPathElement = doc.Root.Element("ExportTestPath");
            if (exportTestPathElement != null && !String.IsNullOrEmpty(exportTestPathElement.Value))
            {
                // The directory is checked when the configuration loads, on the machine running
                // the connector. A path that is missing at that moment is dropped with a warning.
                if (Directory.Exists(exportTestPathElement.Value))
                {
                    Settings.ExportTestPath = exportTestPathElement.Value;
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Warning, 1, "Export test path does not exist: [{0}]",
                                  exportTestPathElement.Value);
                }
            }
            var importTestPathElement = doc.Root.Element("ImportTestPath");
            if (importTestPathElement != null && !String.IsNullOrEmpty(importTestPathElement.Value))
            {
                if (Directory.Exists(importTestPathElement.Value))
                {
                    Settings.ImportTestPath = importTestPathElement.Value;
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Warning, 1, "Import test path does not exist: [{0}]",
                                  importTestPathElement.Value);
                }
            }

            // These three settings are assigned on every non-empty configuration, even when their
            // element is absent: the given default is written back each time.
            Settings.CheckDuplicateAccounts = ParseEnum(doc.Root.Element("CheckDuplicateAccounts"),
                                                        CheckDuplicateAccountsMode.Always);
            Settings.ExportDiscounts = ParseEnum(doc.Root.Element("ExportDiscounts"), ExportDiscounts.None);

            Settings.ExportProductReferences = ParseEnum(doc.Root.Element("ExportProductReferences"),
                                                         ExportProductReferences.None);
        }

        /// <summary>
        /// Empty or missing elements return the default. Enum.TryParse ignores letter case, and it
        /// also accepts numeric text and comma-separated names. Unparsable text is logged, and the
        /// default is used.
        /// </summary>
        private T ParseEnum<T>(System.Xml.Linq.XElement element, T defaultValue) where T : struct
        {
            if (element == null || String.IsNullOrEmpty(element.Value)) return defaultValue;

            T result;
            if (Enum.TryParse(element.Value, true, out result)) return result;

            ts.Warning1(String.Format("Failed to parse value {0} of shop connector configuration element {1}", element.Value,
                       element.Name));

            return defaultValue;
        }

        protected void ProgressChanged(int current, int total, double percent, string message)
        {
            // Wraps the separate values into event arguments and uses the same raise path as the
            // other overload.
            ProgressChanged(new ProgressEventArgs(current, total, percent, message));
        }

        protected void ProgressChanged(ProgressEventArgs args)
        {
            // With no subscribers nothing happens, and no exception is raised.
            if (OnProgressChanged != null)
            {
                OnProgressChanged(this, args);
            }
        }

        #endregion
    }
}
