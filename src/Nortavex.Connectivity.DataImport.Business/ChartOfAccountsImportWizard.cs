/*
 * Imports a chart of accounts from an Excel file in two import runs that share one configuration
 * object. OnCreate registers the runtime properties and a fallback configuration. The file button
 * stores the chosen path, and the start button drives the sequence. First it snapshots the
 * existing financial account ids and imports accounts through one gateway. If that run was not
 * cancelled, it snapshots the ids again and imports structures through a second gateway, passing
 * the chart id and the newly created ids. Before each run, InitConfiguration rebuilds
 * m_ImportConfig, and RunInteractiveImport then adds the file path to it.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;

using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

using OblaTec.BW2Global;

using Nortavex.Connectivity.DataImport.Configuration;

namespace Nortavex.Connectivity.DataImport
{
    public class ChartOfAccountsImportWizard : BusinessSuiteBase
    {
        /// <summary>
        /// Configuration used by the next import run. InitConfiguration replaces the whole object
        /// before each run, and RunInteractiveImport then adds the file path elements to the
        /// replacement.
        /// </summary>
        private DataImportConfig m_ImportConfig;

        /// <summary>
        /// Registers the runtime properties that the start handler reads later, then seeds a
        /// fallback configuration in case none exists yet.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            // This value is converted to long and passed as the ChartId of the structure import,
            // so the default 0 is sent unchanged when no dimension is chosen.
            Properties.Add("Runtime_ChartOfAccounts_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_UnifiedImport_FilePath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal, 0);

            ListItems cbOptionsItems = new ListItems(true);
            cbOptionsItems.Add(ImportOption.CreateAlways, Enum.GetName(typeof(ImportOption), ImportOption.CreateAlways));
            // Only CreateAlways is offered and the field is read-only, so the first step always
            // creates.
            var dataImportOption = Properties.Add("Runtime_UnifiedImport_FinancialAccounts_Options", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            dataImportOption.ListItems = cbOptionsItems;
            dataImportOption.Value = ImportOption.CreateAlways;
            dataImportOption.ReadOnly = true;

            var dataImportSection = ConfigurationManager.GetSection("dataImport") as DataImportSection;

            // set necessary default import configuration settings if not already defined
            if (m_ImportConfig == null)
            {
                m_ImportConfig = new DataImportConfig();
                m_ImportConfig.CancelOnError = true;
                m_ImportConfig.BatchSize = 20;
                m_ImportConfig.SingleTransaction = true;
                m_ImportConfig.ActivationAfterImport = true;

                // This fallback option is not what the start handler uses, because
                // InitConfiguration builds a new object with the option read from the form.
                m_ImportConfig.Option = ImportOption.OverrideExistingData;

                // set tracker configuration
                try
                {
                    // If the dataImport section or its tracker entry is missing, the lookup throws
                    // and the empty catch leaves TrackerElement unset, so form creation still
                    // succeeds.
                    m_ImportConfig.TrackerElement = new XElement("Tracker",
                        new XAttribute("name", "TextLogfileTracker"),
                        new XAttribute("class", dataImportSection.Trackers["TextLogfileTracker"].ElementType)
                    );
                }
                catch { }  // ignore
            }
        }

        /// <summary>
        /// The account step runs outside a single transaction. The gateway class is given as an
        /// assembly-qualified type name instead of being looked up in the configuration section.
        /// </summary>
        private void InitImportFinancialAccountsConfiguration(ImportOption importOption)
        {
            InitConfiguration(importOption, false,
                 "ChartOfAccountsFinancialAccountsGateway", "Nortavex.Connectivity.DataImport.ChartOfAccountsFinancialAccountsGateway, Nortavex.Connectivity.DataImport.Business");
        }

        /// <summary>
        /// Builds a new configuration, which drops any Path elements added for an earlier run. Only
        /// the gateway class name is passed in directly; the conversion, reader and tracker class
        /// names are looked up by name in the dataImport section, so those entries must exist
        /// there.
        /// </summary>
        private void InitConfiguration(
            ImportOption importOption, bool singleTransaction, string gatewayName, string className, 
            long? chartId = null, List<long> financialAccountIds = null)
        {
            // If this section is not registered it comes back null, and the conversion, reader and
            // tracker lookups below throw.
            var dataImportSection = ConfigurationManager.GetSection("dataImport") as DataImportSection;

            m_ImportConfig = new DataImportConfig();
            m_ImportConfig.CancelOnError = true;
            m_ImportConfig.BatchSize = 20;
            m_ImportConfig.SingleTransaction = singleTransaction;
            m_ImportConfig.ActivationAfterImport = true;

            m_ImportConfig.Option = importOption;

            //
            // CreateImportConfigurationElement required and optional
            //
            XElement gatewayElement = CreateImportConfigurationElement(gatewayName, "Gateway", className);
            // FinancialAccountIds is added only together with ChartId. For example, chartId 7 with
            // ids [12, 15] gives ChartId="7" FinancialAccountIds="12;15", and an empty list gives
            // an empty attribute.
            if (chartId != null)
            {
                gatewayElement.Add(new XAttribute("ChartId", chartId));
                if (financialAccountIds != null)
                {
                    gatewayElement.Add(new XAttribute("FinancialAccountIds", string.Join(";", financialAccountIds)));
                }
            }
            m_ImportConfig.GatewayElement = gatewayElement;
            m_ImportConfig.Name = gatewayName;
            m_ImportConfig.ConversionElement = CreateImportConfigurationElement("ExcelConversion", "Conversion", dataImportSection.Conversions);
            m_ImportConfig.ReaderElement = CreateImportConfigurationElement("ExcelReader", "Reader", dataImportSection.Readers);
            m_ImportConfig.TrackerElement = CreateImportConfigurationElement("TextLogfileTracker", "Tracker", dataImportSection.Trackers);
        }

        /// <summary>
        /// The structure step always uses CreateAlways in one transaction. ChartId comes from the
        /// dimension property, and the optional id list narrows that gateway's work to the given
        /// accounts.
        /// </summary>
        private void InitImportFinancialAccountStructuresConfiguration(List<long> financialAccountIds = null)
        {
            InitConfiguration(
                ImportOption.CreateAlways, true, "ChartOfAccountsGateway",
                "Nortavex.Connectivity.DataImport.ChartOfAccountsGateway, Nortavex.Connectivity.DataImport.Business",
                Convert.ToInt64(Properties["Runtime_ChartOfAccounts_Dimension_ID"].Value), financialAccountIds);
        }

        /// <summary>
        /// Returns null for an empty name, which leaves the matching config element null so that
        /// RunInteractiveImport skips it. Otherwise the class attribute is the ElementType of the
        /// named entry in the section collection.
        /// </summary>
        private XElement CreateImportConfigurationElement<T>(string name, string elementName,
            DataImportElementCollection<T> configSectionElementCollection) where T : DataImportElement
        {
            if (String.IsNullOrEmpty(name) == false)
            {
                var droppingInConfigProfile = new XElement(elementName,
                    new XAttribute("name", name),
                    new XAttribute("class", configSectionElementCollection[name].ElementType)
                );

                return droppingInConfigProfile;
            }

            return null;
        }

        /// <summary>
        /// Same shape as the generic overload, except that the class attribute is taken literally
        /// from className.
        /// </summary>
        private XElement CreateImportConfigurationElement(string name, string elementName, string className)
        {
            if (String.IsNullOrEmpty(name) == false)
            {
                var droppingInConfigProfile = new XElement(elementName,
                    new XAttribute("name", name),
                    new XAttribute("class", className)
                );

                return droppingInConfigProfile;
            }

            return null;
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            if (sender.Name == "Runtime_UnifiedImport_FilePath")
            {
                var filePath = Convert.ToString(Properties[sender.Name].Value);
                if (String.IsNullOrEmpty(filePath) == false)
                {
                    var dataImportSection = ConfigurationManager.GetSection("dataImport") as DataImportSection;
                    var ext = Path.GetExtension(filePath);
                }
            }
        }

        /// <summary>
        /// Reacts only to Click events, from the file selection button and the start button.
        /// </summary>
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (e.Name == "Click")
            {
                //
                // Choose file
                //
                if (sender.Name == "btnSelectFile")
                {
                    var filePath = FileDialog.OpenFile("",
                            "Microsoft Excel Files (*.xls, *.xlsx, *.xlsm)|*.xls;*.xlsx;*.xlsm");
                    // An empty result leaves the previously stored path as it was.
                    if (String.IsNullOrEmpty(filePath) == false)
                    {
                        Properties["Runtime_UnifiedImport_FilePath"].Value = filePath;
                    }
                }
                //
                // Start import
                //
                else if (sender.Name == "btnStart")
                {
                    // Runs the whole two-step sequence interactively. If either step throws, the
                    // error is rethrown with the original message, and Close is skipped so the
                    // form stays open.
                    ExecuteAsInteractive<IInteractive>((IInteractive i) =>
                    {
                        try
                        {
                            List<long> d1MandantOrgFundElements = null;
                            List<long> d1MandantOrgFundElements_NewIds = null;

                            var importFinancialAccountsOption =
                                (ImportOption)Convert.ToInt32(Properties["Runtime_UnifiedImport_FinancialAccounts_Options"].Value);

                            // This snapshot must be taken before the account import, because
                            // subtracting it from the later snapshot yields exactly the ids that
                            // the import added.
                            if (importFinancialAccountsOption == ImportOption.CreateAlways)
                            {
                                // Muss vor dem jeweiligen Importschritt ausgeführt werden!
                                d1MandantOrgFundElements = GetFinancialAccountsIds();
                            }

                            InitImportFinancialAccountsConfiguration(importFinancialAccountsOption);

                            // Returns false when the user cancelled. In that case the structure
                            // step is skipped and the form just closes.
                            var importSuccessful = RunInteractiveImport();
                            if (importSuccessful)
                            {
                                if (importFinancialAccountsOption == ImportOption.CreateAlways)
                                {
                                    // Example: before {1, 2} and after {1, 2, 3, 4}, Except yields
                                    // [3, 4], and those become the FinancialAccountIds attribute.
                                    d1MandantOrgFundElements_NewIds = GetFinancialAccountsIds();

                                    // Parameter financialAccountsIds gibt die neuen KKA-Struktur-ieds an, damit die Logik in der Gateway moeglich wird
                                    InitImportFinancialAccountStructuresConfiguration(
                                        d1MandantOrgFundElements_NewIds.Except(d1MandantOrgFundElements).ToList()
                                    );
                                }
                                else
                                {
                                    // Bei 'Update' und 'CreateOrUpdate' müssen die Stuktur-Ids nicht angegeben werden
                                    InitImportFinancialAccountStructuresConfiguration();
                                }

                                // The result of the structure run is not checked; Close follows in
                                // either case.
                                RunInteractiveImport();
                            }

                            Close();
                        }
                        catch (Exception ex)
                        {
                            throw new BW2Exception("Failed to serialize configuration: " + ex.Message);
                        }
                    });
                }
            }
        }

        /// <summary>
        /// Reads every FinancialAccount_ID from terpFinancialAccounts. A null table or zero rows
        /// gives an empty list, and row order does not matter to the Except that consumes it.
        /// </summary>
        private List<long> GetFinancialAccountsIds()
        {
            var financialAccountsIds = new List<long>();

            Table tableCacheAll = Portal.GetTable("SELECT FinancialAccount_ID FROM terpFinancialAccounts");
            if (tableCacheAll != null && tableCacheAll.RowCount > 0)
            {
                for (var i = 0; i < tableCacheAll.RowCount; i++)
                {
                    financialAccountsIds.Add(Convert.ToInt64(tableCacheAll.GetValue(i, "FinancialAccount_ID")));
                }
            }

            return financialAccountsIds;
        }

        /// <summary>
        /// Patches the current configuration with the selected file and runs the import. Returns
        /// true unless the user cancelled the run.
        /// </summary>
        private bool RunInteractiveImport()
        {
            new DataImportConfig(XElement.Parse(m_ImportConfig.ToString()));

            var filePath = Convert.ToString(Properties["Runtime_UnifiedImport_FilePath"].Value);

            // Any existing Path is removed first so that repeated runs do not stack Path children.
            // With an empty file path the reader is left without a Path.
            if (m_ImportConfig.ReaderElement != null)
            {
                // remove any existing settings
                XElement pathElement = m_ImportConfig.ReaderElement.Element("Path");
                if (pathElement != null)
                {
                    pathElement.Remove();
                }

                if (String.IsNullOrEmpty(filePath) == false)
                {
                    m_ImportConfig.ReaderElement.Add(new XElement("Path", filePath));
                }
            }

            if (m_ImportConfig.TrackerElement != null)
            {
                // remove any existing settings
                XElement pathElement = m_ImportConfig.TrackerElement.Element("Path");
                if (pathElement != null)
                {
                    pathElement.Remove();
                }

                if (String.IsNullOrEmpty(filePath) == false)
                {
                    // The tracker gets the file's folder rather than the file, for example
                    // C:\data\accounts.xlsx gives C:\data.
                    m_ImportConfig.TrackerElement.Add(new XElement("Path", Path.GetDirectoryName(filePath)));
                }
            }

            var interactiveDataImport = new InteractiveDataImport(this.Application.StartItem, m_ImportConfig);
            interactiveDataImport.Execute();

            return !interactiveDataImport.Cancelled;
        }
    }
}
