/*
 * Collects the settings for a construction-project import in a dialog, stores them between
 * sessions and turns them into an XML import configuration that InteractiveDataImport then runs.
 * OnCreate registers the form properties and restores saved values, and OnHide saves them again.
 * OnControlEvent handles the OK button, the file browser and the partner-type identifier grid. On
 * OK the chosen import format goes through GetImportFormat, and then a gateway, reader, conversion
 * and tracker element are built and wrapped in a DataImportConfig. The identifier pairs live in
 * m_PartnerTypeIdentifiers, and both the grid and the generated configuration read from that
 * collection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml.Linq;
using BW2Global = OblaTec.BW2Global;
using BW2Browser = OblaTec.BW2Browser;
using BB = OblaTec.BusinessSuite;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Common.Relations;
using static Nortavex.Business.Constants.Common.Objects;
using static Nortavex.Business.Constants.Projects.Objects;
using static Nortavex.Business.Constants.Projects.Dimensions;
using static Nortavex.Business.Constants.Projects.Registry;
using Nortavex.Diagnostics.Extensions;
using System.Diagnostics;
using System.Windows.Forms;

namespace Nortavex.Connectivity.DataImport
{
    public class ConstructionProjectImportWizard : BB.BusinessSuiteBase, IElementConfigurationEditor
    {
        /// <summary>
        /// User-settings key under which the identifier pairs are saved as the collection's
        /// ToString text and read back with ProjectPartnerTypeIdentifierCollection.Parse.
        /// </summary>
        private const string UserSettingsPartnerTypeIdentifiers = "Runtime_PartnerTypeIdentifiers";

        /// <summary>
        /// Control name of the identifier grid. OnControlEvent uses it to route grid events, and
        /// the add-button handler uses it to find the grid through Host and refresh it.
        /// </summary>
        private const string PartnerTypeIdentifierGridName = "TGRoleIdentifiers";


        /// <summary>
        /// Name of the form property that holds the selected import-format dimension ID. It is
        /// shared by OnAddProperties, which registers it and sets its default, and GetImportFormat,
        /// which reads and checks it.
        /// </summary>
        private const string ImportFormatPropertyName = "Runtime_ImportFormat_Dimension_ID";

        /// <summary>
        /// Pairs of partner type ID and identifier ID. OnCreate replaces it with an empty
        /// collection, OnLoadUserSettings may replace it with a parsed one, the grid handlers add
        /// and remove pairs, and the gateway element and user settings store its text form.
        /// </summary>
        protected ProjectPartnerTypeIdentifierCollection m_PartnerTypeIdentifiers;

        /// <summary>
        /// A single static trace source for all instances. GetFormatType uses it to record which
        /// format number an import runs with.
        /// </summary>
        private static readonly TraceSource traceSource = new TraceSource("Connectivity.Import");

        /// <summary>
        /// Maps each built-in format dimension ID to the format number written into the gateway
        /// element. Lazy builds the dictionary once, on first use in GetFormatType. IDs missing
        /// from it are handled there as custom formats.
        /// </summary>
        private static readonly Lazy<Dictionary<Int64, Int32>> FormatDimensionToFormatType = new Lazy<Dictionary<Int64, Int32>>(() =>
            new Dictionary<Int64, Int32>
            {
                {
                    ConstructionProjectImportFormatInfomanager.Id,
                    ConstructionProjectImportFormatType.Infomanager
                },
                {
                    ConstructionProjectImportFormatBaublatt.Id,
                    ConstructionProjectImportFormatType.Baublatt
                },
                {
                    ConstructionProjectImportFormatBindexis.Id,
                    ConstructionProjectImportFormatType.BIndexis
                },
                {
                    ConstructionProjectImportFormatiBau.Id,
                    ConstructionProjectImportFormatType.IBau
                },
                {
                    ConstructionProjectImportFormatOlmero.Id,
                    ConstructionProjectImportFormatType.Olmero
                },
                {
                    ConstructionProjectImportFormatBindexisNew.Id,
                    ConstructionProjectImportFormatType.BIndexisNew
                },
                {
                    ConstructionProjectImportFormatOlmeroNew.Id,
                    ConstructionProjectImportFormatType.OlmeroNew
                }
            });

        /// <summary>
        /// On create
        /// </summary>
        protected override void OnCreate()
        {
            // The base class is initialized first, and after that the properties are registered.
            // OnLoadUserSettings writes into those properties, so it must run after
            // OnAddProperties.
            base.OnCreate();

            // load configuration
            this.m_PartnerTypeIdentifiers = new ProjectPartnerTypeIdentifierCollection();

            // Registers every form property with its defaults before any saved value is applied.
            this.OnAddProperties();
            // Any exception while restoring settings is swallowed. The dialog still opens, keeping
            // the defaults from OnAddProperties and whatever values were assigned before the
            // failure.
            try
            {
                this.OnLoadUserSettings();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs when the dialog is hidden, which includes the OK path, where Hide is called before
        /// the import starts. So the settings are saved before the import runs.
        /// </summary>
        protected override void OnHide()
        {
            // Failures while saving are swallowed, so hiding the dialog is never stopped by the
            // settings store.
            base.OnHide();

            // save configuration
            try
            {

                this.OnSaveUserSettings();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Dispatches on the sender's control name and then on the event name. Events from controls
        /// that aren't listed are only passed to the base class.
        /// </summary>
        protected override void OnControlEvent(BW2Browser.Forms.Control sender, BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            // For the OK button, only a Click starts anything, and only after
            // ValidateConfiguration passes. If validation fails, a message is shown and the dialog
            // stays open.
            if ( sender.Name == "ButtonOK")
            {
                if (e.Name == "Click")
                {
                    if (this.ValidateConfiguration())
                    {
                        // Stays null unless CreateConfiguration completes inside the interactive
                        // call. In that case the dialog is neither hidden nor closed.
                        DataImportConfig config = null;
                        // Builds the configuration through ExecuteAsInteractive. Any exception
                        // from the build, including the format errors from GetImportFormat, is
                        // rethrown as a BW2Exception that carries the original message.
                        this.ExecuteAsInteractive<BW2Browser.IInteractive>((i) =>
                        {
                            try
                            {
                                config = this.CreateConfiguration();
                            }
                            catch (Exception eg)
                            {
                                throw new BW2Global.BW2Exception("Failed to serialize configuration: " + eg.Message);
                            }
                        }, null);
                        // The import starts only once a configuration object exists.
                        if (config != null)
                        {
                            // Order: hide (which saves the settings through OnHide), run the
                            // import, then close in the finally block. Close therefore runs after
                            // a successful import and also after the catch block logs a failure
                            // and returns.
                            try
                            {
                                // Hide only if configuration is valid
                                this.Hide();

                                var ci = new InteractiveDataImport(this, config);
                                ci.Execute();
                            }
                            catch (Exception eg)
                            {
                                // Import failures are logged to the portal trace and not shown
                                // again here. The finally block still closes the dialog.
                                this.Portal.Trace.Log(eg, "Construction project import failed", this);
                                return;
                            }
                            finally
                            {
                                this.Close();
                            }
                        }
                    }
                }
            }
            else if (e.Name == "Click" && sender.Name == "ButtonBrowseFile")
            {
                // Opens the file dialog in the last used folder and limits the choice to .csv and
                // .xml files.
                string filePath = BW2Browser.Tools.FileDialog.OpenFile(Convert.ToString(this.Properties["Runtime_FolderPath"].Value), "Import Baublatt Files|*.csv;*.xml");
                // An empty result clears both the file path and the folder. The next
                // ValidateConfiguration then reports the missing file path.
                if (string.IsNullOrEmpty(filePath))
                {
                    this.Properties["Runtime_FilePath"].Value = "";
                    this.Properties["Runtime_FolderPath"].Value = "";
                }
                else
                {
                    // Stores the full path for the reader element and the containing directory as
                    // the start folder for the next browse. Only the folder is kept in user
                    // settings.
                    FileInfo fi = new FileInfo(filePath);
                    this.Properties["Runtime_FilePath"].Value = filePath;
                    this.Properties["Runtime_FolderPath"].Value = fi.DirectoryName;
                }
            }
            else if (sender.Name == PartnerTypeIdentifierGridName)
            {
                // Both grid menu actions mark the event handled, change only
                // m_PartnerTypeIdentifiers, and then call RefreshData. The refresh raises
                // RefreshingData, which rebuilds the rows from the collection.
                if (e.Name == "MenuItem.NewItem")
                {
                    e.Handled = true;
                    this.AddPartnerTypeIdentifier();
                    sender.RefreshData();
                }
                else if (e.Name == "MenuItem.DeleteItem")
                {
                    e.Handled = true;
                    // The grid's own table is only read while the selected rows are removed from
                    // the collection. Row indexes therefore stay valid through the whole loop, and
                    // several selected rows can be removed in one pass.
                    var table = ((BW2Browser.Controls.TreeGrid)sender).InnerTable;
                    for (int i = 0; i < table.RowCount; i++)
                    {
                        if (table.Rows[i].Selected)
                        {
                            // Each row is identified by its partner type and identifier pair, and
                            // Remove is called with that pair.
                            var partnerType = Convert.ToInt64(table.GetValue(i, "ProjectAccount_Type_Dimension_ID"));
                            var ident = Convert.ToInt64(table.GetValue(i, "Identifier_Dimension_ID"));
                            this.m_PartnerTypeIdentifiers.Remove(partnerType, ident);
                        }
                    }
                    sender.RefreshData();
                }
                else if (e.Name == "RefreshingData")
                {
                    // On refresh the table is emptied and refilled from m_PartnerTypeIdentifiers,
                    // one row per pair. The collection, not the grid, is the source of truth.
                    BW2Browser.Tools.Table table =
                        ((BW2Browser.Controls.TreeGrid.RefreshingData)e).Table;
                    table.DeleteAllRows();
                    foreach (ProjectPartnerTypeIdentifier partnerType in this.m_PartnerTypeIdentifiers)
                    {
                        // Adds one row and fills it by addressing the last row index. For example,
                        // with two rows already present, the new row is index 2 and both columns
                        // are set there.
                        table.Rows.Add(1);
                        table.SetValue(table.RowCount - 1, "ProjectAccount_Type_Dimension_ID",
                                       partnerType.PartnerTypeId);
                        table.SetValue(table.RowCount - 1, "Identifier_Dimension_ID",
                                       partnerType.IdentifierId);
                    }
                }
            }
            else if (e.Name == "Click" && sender.Name == "btnAddPartnerTypeIdentifier")
            {
                // Same action as the grid's NewItem menu. The grid is looked up by name through
                // Host so that it can be refreshed from the collection.
                this.AddPartnerTypeIdentifier();
                this.Host[PartnerTypeIdentifierGridName].RefreshData();
            }
        }

        /// <summary>
        /// Reads the two picker properties and adds their pair to the collection. A zero identifier
        /// counts as nothing chosen, and then nothing is added. A zero partner type is still
        /// accepted when an identifier is set.
        /// </summary>
        private void AddPartnerTypeIdentifier()
        {
            Int64 partnerTypeId = Convert.ToInt64(this.Properties["Runtime_AddIdentifier_ProjectAccontType_Dimension_ID"].Value);
            Int64 identifierId = Convert.ToInt64(this.Properties["Runtime_AddIdentifier_Identifier_Dimension_ID"].Value);
            if (identifierId != 0)
            {
                this.m_PartnerTypeIdentifiers.Add(partnerTypeId, identifierId);                
            }
        }

        /// <summary>
        /// Registers every form property, and sets browse sources, validation rules and defaults.
        /// Properties must exist before OnLoadUserSettings, the event handlers and the
        /// Create*Element methods read them by name.
        /// </summary>
        protected void OnAddProperties()
        {
            // The file path is marked as required. ValidateConfiguration checks it separately
            // before OK proceeds.
            BW2Browser.BusinessObjects.BusinessProperty prop = this.Properties.Add("Runtime_FilePath", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.RequiresValue = true;
            this.Properties.Add("Runtime_FolderPath", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);


            prop = this.Properties.Add("Runtime_AddIdentifier_ProjectAccontType_Dimension_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = ProjectPartnerType.Guid;

            prop = this.Properties.Add("Runtime_AddIdentifier_Identifier_Dimension_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = Tag.Guid;
            // Limits the identifier picker with the SQL filter returned by GetIdentifierSqlWhere
            // for the tag object and the accounts group.
            prop.UserValidationRuleSQL = GetIdentifierSqlWhere(Tag.Guid, new[] { Constants.Accounts.Groups.Accounts.Guid });

            prop = this.Properties.Add("Runtime_Default_FirstContact_Dimension_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = Constants.Accounts.Dimensions.FirstContact.Guid;

            prop = this.Properties.Add("Runtime_Default_Personnel_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            // Required default employee. ValidateConfiguration rejects a value of zero.
            prop.RequiresValue = true;
            prop.BrowseGUID = Organization.Groups.Employees.Guid;

            prop = this.Properties.Add("Runtime_Default_Project_Personnel_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.RequiresValue = false;
            prop.BrowseGUID = Organization.Groups.Employees.Guid;

            if (Convert.ToInt64(this.Portal.User.GetPropertyValue("Personnel_ID")) != 0)
            {
                prop.Value = this.Portal.User.ID;
            }


            prop = this.Properties.Add("Runtime_PostCode_ProjectAccontType_Dimension_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = ProjectPartnerType.Guid;

            Int64 company = 0;
            Int64 companySite = 0;

            // Company defaults: the company selector's current company and site come first when
            // the selector is enabled. If the company is still zero and the user has a personnel
            // record, the personnel's company and site are used instead. Example: selector
            // disabled, Personnel_Company_ID 7 gives company 7.
            var currentCompanyCache = BB.KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance;
            // Check if company selector is enabled
            if (currentCompanyCache.Enabled)
            {
                company = currentCompanyCache.CurrentUserCompany;
                companySite = currentCompanyCache.CurrentUserCompanySite;
            }

            if (company == 0 && Convert.ToInt64(this.Portal.User.GetPropertyValue("Personnel_ID")) != 0)
            {
                company = Convert.ToInt64(this.Portal.User.GetPropertyValue("Personnel_Company_ID"));
                companySite = Convert.ToInt64(this.Portal.User.GetPropertyValue("Personnel_CompanySite_ID"));
            }

            // Company and site are not restored from or written to user settings. Each opening
            // recomputes them from the rules above.
            prop = this.Properties.Add("Runtime_Company_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = Organization.Objects.Company.Guid;
            prop.Value = company;

            prop = this.Properties.Add("Runtime_CompanySite_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = Organization.Objects.CompanySite.Guid;
            // The site picker is filtered by the value of Runtime_Company_ID. That property is
            // registered first and referenced by name in the rule.
            prop.UserValidationRuleSQL = "CompanySite_Company_ID = [{Runtime_Company_ID}]";
            prop.Value = companySite;

            // The import format defaults to the user's default format dimension value. If that
            // leaves the property empty, the Infomanager format ID is used.
            prop = this.Properties.Add(ImportFormatPropertyName, BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.BrowseGUID = ConstructionProjectImportFormat.Guid;
            prop.Value = ConstructionProjectImportFormatUserDefault.ValueId;
            if (prop.IsEmpty)
            {
                prop.Value = ConstructionProjectImportFormatInfomanager.Id;
            }


            this.Properties.Add("Runtime_AddressCheck", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

            this.Properties.Add("Runtime_ContactCheck", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

            this.Properties.Add("Runtime_NotOverwriteAddresses", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

            this.Properties.Add("Runtime_NotOverwriteContacts", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

            // The project code prefix defaults to "BB_". A saved user setting replaces it, and the
            // gateway element passes it on.
            prop = this.Properties.Add("Runtime_ProjectCode_Prefix", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
            prop.Value = "BB_";

        }


        /// <summary>
        /// Checks the two required values in order: first the file path, then the default employee.
        /// Only the first missing one is reported, and the message names the caption of the control
        /// bound to that property. Returns false when a message was shown, true otherwise.
        /// </summary>
        public bool ValidateConfiguration()
        {
            string missingPropName = "";
            if (string.IsNullOrEmpty(Convert.ToString(this.Properties["Runtime_FilePath"].Value)))
            {
                missingPropName = "Runtime_FilePath";
            }
            else if (Convert.ToInt64(this.Properties["Runtime_Default_Personnel_ID"].Value) == 0)
            {
                    missingPropName = "Runtime_Default_Personnel_ID";
            }

            if (!string.IsNullOrEmpty(missingPropName))
            {
                // Replaces the [{Caption}] placeholder in the DataMissing caption text with the
                // current caption of the control bound to the missing property.
                BW2Browser.Forms.Control ctrl = this.Properties[missingPropName].FindControl();
                this.ShowInformation<BW2Browser.IInteractive>(this
                                .GetCaptionByKey("DataMissing")
                                .Replace("[{Caption}]", ((BW2Browser.Forms.ICaptionControl)ctrl).CurrentCaption),
                            "Contoso", false, null);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Each setting is applied only when its key exists, so on first use the defaults from
        /// OnAddProperties remain. Values are read with the same type used by OnSaveUserSettings:
        /// string, long or boolean.
        /// </summary>
        protected void OnLoadUserSettings()
        {
            string key = "Runtime_FolderPath";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetString(key);
            }
            if (this.UserSettings.KeyExists(key))
            {
                // Replaces the empty collection created in OnCreate with the pairs parsed from the
                // saved text.
                string partnerTypeIdentifiers = this.UserSettings.GetString(UserSettingsPartnerTypeIdentifiers);
                this.m_PartnerTypeIdentifiers = ProjectPartnerTypeIdentifierCollection.Parse(partnerTypeIdentifiers);
            }

            key = "Runtime_Default_FirstContact_Dimension_ID";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetLong(key);
            }

            key = "Runtime_Default_Personnel_ID";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetLong(key);
            }

            key = "Runtime_Default_Project_Personnel_ID";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetLong(key);
            }

            key = "Runtime_PostCode_ProjectAccontType_Dimension_ID";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetLong(key);
            }

            key = "Runtime_ContactCheck";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetBoolean(key);
            }

            key = "Runtime_AddressCheck";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetBoolean(key);
            }

            key = "Runtime_NotOverwriteAddresses";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetBoolean(key);
            }

            key = "Runtime_NotOverwriteContacts";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetBoolean(key);
            }

            key = "Runtime_ProjectCode_Prefix";
            if (this.UserSettings.KeyExists(key))
            {
                this.Properties[key].Value = this.UserSettings.GetString(key);
            }
        }


        /// <summary>
        /// Writes the folder path, the identifier pairs and the defaults and checkboxes restored by
        /// OnLoadUserSettings. The file path, company, site and import format are not written, so
        /// they start from their defaults on the next opening.
        /// </summary>
        protected void OnSaveUserSettings()
        {
            this.UserSettings.SetValue("Runtime_FolderPath", Convert.ToString(this.Properties["Runtime_FolderPath"].Value));
            // Stored as the collection's ToString text, which OnLoadUserSettings passes back to
            // Parse.
            this.UserSettings.SetValue(UserSettingsPartnerTypeIdentifiers, this.m_PartnerTypeIdentifiers.ToString());
            this.UserSettings.SetValue("Runtime_Default_FirstContact_Dimension_ID", Convert.ToInt64(this.Properties["Runtime_Default_FirstContact_Dimension_ID"].Value));
            this.UserSettings.SetValue("Runtime_Default_Personnel_ID", Convert.ToInt64(this.Properties["Runtime_Default_Personnel_ID"].Value));
            this.UserSettings.SetValue("Runtime_Default_Project_Personnel_ID", Convert.ToInt64(this.Properties["Runtime_Default_Project_Personnel_ID"].Value));
            this.UserSettings.SetValue("Runtime_PostCode_ProjectAccontType_Dimension_ID", Convert.ToInt64(this.Properties["Runtime_PostCode_ProjectAccontType_Dimension_ID"].Value));
            this.UserSettings.SetValue("Runtime_ContactCheck", Convert.ToBoolean(this.Properties["Runtime_ContactCheck"].Value));
            this.UserSettings.SetValue("Runtime_AddressCheck", Convert.ToBoolean(this.Properties["Runtime_AddressCheck"].Value));
            this.UserSettings.SetValue("Runtime_NotOverwriteAddresses", Convert.ToBoolean(this.Properties["Runtime_NotOverwriteAddresses"].Value));
            this.UserSettings.SetValue("Runtime_NotOverwriteContacts", Convert.ToBoolean(this.Properties["Runtime_NotOverwriteContacts"].Value));
            this.UserSettings.SetValue("Runtime_ProjectCode_Prefix", Convert.ToString(this.Properties["Runtime_ProjectCode_Prefix"].Value));

        }


        /// <summary>
        /// Returns the selected format dimension ID. It succeeds only when the format property is
        /// bound to a control on the form and holds a non-zero value. The five CSV-based formats
        /// also require a .csv file extension. Every Create*Element method calls it, so each one
        /// applies the same checks.
        /// </summary>
        protected virtual Int64 GetImportFormat()
        {
            // Path.GetExtension returns the extension with its dot, for example ".CSV" for
            // "data.CSV". It is empty when the path has no extension.
            string extension = Path.GetExtension(this.Properties["Runtime_FilePath"].ValueAsString);

            var prop = this.Properties[ImportFormatPropertyName];

            // Without a control for the format property, the method throws even if the property
            // holds a value.
            if (prop.FindControl() != null)
            {
                Int64 result = prop.ValueAsInt64;
                if (result == 0)
                {
                   throw new InvalidOperationException("Import format is undefined");
                }

                // These IDs are the formats that CreateReaderConfigurationElement sends to
                // TextFileReader. Infomanager, iBau and custom format IDs skip the extension
                // check.
                if (result == ConstructionProjectImportFormatOlmero.Id 
                    || result == ConstructionProjectImportFormatBindexis.Id 
                    || result == ConstructionProjectImportFormatBaublatt.Id
                    || result == ConstructionProjectImportFormatBindexisNew.Id
                    || result == ConstructionProjectImportFormatOlmeroNew.Id)
                {
                    // A case-insensitive comparison, so "x.CSV" passes. An Olmero format with
                    // "x.xml" throws a BW2Exception, and the OK handler passes it on with its
                    // message.
                    if (String.Compare(extension, ".csv", true) != 0)
                    {
                        throw new BW2Global.BW2Exception("Import format is inconsistent with file extension");
                    }
                }
                return result;
            }

            throw new InvalidOperationException("Import format is undefined");
        }

        /// <summary>
        /// Builds the Gateway element. Its class attribute names the type that will receive the
        /// import settings as child elements named for the gateway. The values come from the form
        /// properties, the identifier collection and the resolved format number.
        /// </summary>
        protected virtual XElement CreateGatewayConfigurationElement()
        {
            Int64 importFormat = this.GetImportFormat();

            // The iBau format gets its own gateway class. Every other format, including custom
            // ones, uses ConstructionProjectsGateway.
            XElement gatewayElement = new XElement("Gateway",
                                                   new XAttribute("name", "ConstructionProjectsGateway"),
                                                   new XAttribute("class", importFormat == ConstructionProjectImportFormatiBau.Id ?
                                                                            typeof(iBauConstructionProjectsGateway).AssemblyQualifiedName :
                                                                            typeof(ConstructionProjectsGateway).AssemblyQualifiedName));

            gatewayElement.Add(new XElement("Default_FirstContact_ID", this.Properties["Runtime_Default_FirstContact_Dimension_ID"].ValueAsInt64));
            gatewayElement.Add(new XElement("Default_Personnel_ID", this.Properties["Runtime_Default_Personnel_ID"].ValueAsInt64));
            gatewayElement.Add(new XElement("Default_Project_Personnel_ID", this.Properties["Runtime_Default_Project_Personnel_ID"].ValueAsInt64));
            gatewayElement.Add(new XElement("Personnel_Roletype_ID", this.Properties["Runtime_PostCode_ProjectAccontType_Dimension_ID"].ValueAsInt64));
            gatewayElement.Add(new XElement("Account_InteractiveCheck", this.Properties["Runtime_AddressCheck"].ValueAsBoolean));
            gatewayElement.Add(new XElement("Contact_InteractiveCheck", this.Properties["Runtime_ContactCheck"].ValueAsBoolean));


            // A checked "not overwrite" box maps to IgnoreExistingData, and an unchecked one maps
            // to OverrideExistingData. Addresses and contacts are set independently.
            if (this.Properties["Runtime_NotOverwriteAddresses"].ValueAsBoolean)
            {
                gatewayElement.Add(new XElement("Account_ImportOption", ImportOption.IgnoreExistingData));
            }
            else
            {
                gatewayElement.Add(new XElement("Account_ImportOption", ImportOption.OverrideExistingData));
            }

            if (this.Properties["Runtime_NotOverwriteContacts"].ValueAsBoolean)
            {
                gatewayElement.Add(new XElement("Contact_ImportOption", ImportOption.IgnoreExistingData));
            }
            else
            {
                gatewayElement.Add(new XElement("Contact_ImportOption", ImportOption.OverrideExistingData));
            }

            // A null prefix is written as an empty element instead of relying on ValueAsString.
            gatewayElement.Add(new XElement("ProjectCode_Prefix", this.Properties["Runtime_ProjectCode_Prefix"].Value != null ?  this.Properties["Runtime_ProjectCode_Prefix"].ValueAsString : string.Empty));
            // Uses the same text form that OnSaveUserSettings stores.
            gatewayElement.Add(new XElement("ProjectPartnerTypeIdentifiers", this.m_PartnerTypeIdentifiers.ToString()));
            gatewayElement.Add(new XElement("Project_Company_ID", this.Properties["Runtime_Company_ID"].ValueAsInt64));
            gatewayElement.Add(new XElement("Project_CompanySite_ID", this.Properties["Runtime_CompanySite_ID"].ValueAsInt64));
            // The format is written as the number from GetFormatType, not as the dimension ID.
            // Custom formats get the number parsed from their dimension code.
            gatewayElement.Add(new XElement("ConstructionProject_ImportFormat", GetFormatType(importFormat)));

            return gatewayElement;
        }

        /// <summary>
        /// Selects the reader by format. The CSV formats checked in GetImportFormat read the file
        /// as text, and every other format uses the XML reader with the encoding set to UTF-8.
        /// </summary>
        protected virtual XElement CreateReaderConfigurationElement()
        {
            Int64 importFormat = this.GetImportFormat();

            if (importFormat == ConstructionProjectImportFormatOlmero.Id
                || importFormat == ConstructionProjectImportFormatBindexis.Id
                || importFormat == ConstructionProjectImportFormatBaublatt.Id
                || importFormat == ConstructionProjectImportFormatBindexisNew.Id
                || importFormat == ConstructionProjectImportFormatOlmeroNew.Id)
            {
                return new XElement("Reader",
                                    new XAttribute("name", "TextFileReader"),
                                    new XAttribute("class", typeof(TextFileReader).AssemblyQualifiedName),
                                    new XElement("Path", this.Properties["Runtime_FilePath"].ValueAsString)
                                    );
            }
            // Infomanager, iBau and custom formats land here. Encoding.UTF8.WebName yields
            // "utf-8".
            return new XElement("Reader",
                                new XAttribute("name", "XMLFileReader"),
                                new XAttribute("class", typeof(XMLFileReader).AssemblyQualifiedName),
                                new XElement("Path", this.Properties["Runtime_FilePath"].ValueAsString),
                                new XElement("Encoding", Encoding.UTF8.WebName)
                                );
        }

        /// <summary>
        /// Selects the conversion class that matches the format. The Bindexis and Olmero families
        /// get explicit CSV settings: a comma separator for Bindexis, a semicolon for Olmero, and a
        /// double quote as both text qualifier and escape. Baublatt gets no parsing settings, and
        /// all other formats use the XML conversion.
        /// </summary>
        protected virtual XElement CreateConversionConfigurationElement()
        {
            Int64 importFormat = this.GetImportFormat();

            // The Baublatt conversion element carries only a name and a class, with no separator
            // or qualifier elements.
            if (importFormat == ConstructionProjectImportFormatBaublatt.Id)
            {
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectCSVConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectCSVConversion).AssemblyQualifiedName)
                                   );
            }
            else if (importFormat == ConstructionProjectImportFormatBindexis.Id)
            {
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectBindexisCSVConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectBindexisCSVConversion).AssemblyQualifiedName),
                                    new XElement("Separator", ","),
                                    new XElement("TextQualifier", "\""),
                                    new XElement("Escape", "\"")
                                   );
            }
            else if (importFormat == ConstructionProjectImportFormatOlmero.Id)
            {
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectOLMEROCSVConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectOLMEROCSVConversion).AssemblyQualifiedName),
                                    new XElement("Separator", ";"),
                                    new XElement("TextQualifier", "\""),
                                    new XElement("Escape", "\"")
                                   );
            }
            else if (importFormat == ConstructionProjectImportFormatBindexisNew.Id)
            {
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectBindexisNewCSVConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectBindexisNewCSVConversion).AssemblyQualifiedName),
                                    new XElement("Separator", ","),
                                    new XElement("TextQualifier", "\""),
                                    new XElement("Escape", "\"")
                                   );
            }

            else if (importFormat == ConstructionProjectImportFormatOlmeroNew.Id)
            {
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectOlmeroNewCsvConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectOlmeroNewCsvConversion).AssemblyQualifiedName),
                                    new XElement("Separator", ";"),
                                    new XElement("TextQualifier", "\""),
                                    new XElement("Escape", "\"")
                                   );
            }
            else
            {
                // Used for Infomanager, iBau and any custom format ID.
                return new XElement("Conversion",
                                    new XAttribute("name", "ConstructionProjectXMLConversion"),
                                    new XAttribute("class", typeof(ConstructionProjectXMLConversion).AssemblyQualifiedName));
            }
        }


        protected virtual XElement CreateTrackerConfigurationElement()
        {
            // The tracker is the same for every format: a LegacyLogFileTracker named
            // LogFileTracker.
            return new XElement("Tracker",
                                new XAttribute("name", "LogFileTracker"),
                                new XAttribute("class", typeof(LegacyLogFileTracker).AssemblyQualifiedName));
        }


        /// <summary>
        /// Create import configuration
        /// </summary>
        public virtual DataImportConfig CreateConfiguration()
        {
            // Called first, so that a missing format or a wrong file extension throws before any
            // element is built. Each element method then calls it again.
            Int64 importFormat = this.GetImportFormat();

            // The container holds the four elements in a fixed order: gateway, reader, conversion,
            // tracker.
            XElement configContainer = new XElement("Import", new XAttribute("name", "ConstructionProjects"));
            configContainer.Add(this.CreateGatewayConfigurationElement());
            configContainer.Add(this.CreateReaderConfigurationElement());
            configContainer.Add(this.CreateConversionConfigurationElement());
            configContainer.Add(this.CreateTrackerConfigurationElement());


            // OverrideExistingData updates existing records and inserts new ones. Per-address and
            // per-contact behaviour is set separately in the gateway element.
            DataImportConfig config = new DataImportConfig(configContainer);
            // The other settings turn off cancellation on error, a single transaction and
            // activation after import, and use a batch size of one record.
            config.Option = ImportOption.OverrideExistingData;
            config.CancelOnError = false;
            config.SingleTransaction = false;
            config.BatchSize = 1;
            config.ActivationAfterImport = false;
            return config;
        }

        /// <summary>
        /// The getter builds a full configuration each time and returns only the gateway element as
        /// XML text. It throws whenever CreateConfiguration would, for example when no format is
        /// selected. Assigned values are discarded.
        /// </summary>
        public string ConfigurationXml
        {
            get
            {
                return this.CreateConfiguration().GatewayElement.ToString();
            }
            set
            {
            }
        }


        /// <summary>
        /// Turns a format dimension ID into the number for the gateway element. Built-in IDs come
        /// from the static map. Any other ID is treated as custom, and its dimension code, read
        /// from the portal cache, must be an integer. For example, a code "12" yields 12, while a
        /// code "A1" throws.
        /// </summary>
        private Int32 GetFormatType(Int64 importFormatId)
        {
            // Zero means no format was selected. The ArgumentException carries the parameter name
            // as its message.
            if (importFormatId == 0)
            {
                throw new ArgumentException(nameof(importFormatId));
            }

            if (FormatDimensionToFormatType.Value.TryGetValue(importFormatId, out var format))
            {
                traceSource.Information0(String.Format("Importing construction project in format [{0}]", format));
                return format;
            }

            // Reads the dimension's code text through the portal cache by using the
            // [{Dimension_Code}] template.
            var customFormat = this.Portal.Cache.GetItemText(importFormatId, "[{Dimension_Code}]");
            // Int32.TryParse rejects empty, non-numeric and out-of-range codes, so each of these
            // ends in the exception below with the code text in the message.
            if (!Int32.TryParse(customFormat, out var result))
            {
                throw new InvalidOperationException("Сonstruction project custom format [" + customFormat +
                                                    "] cannot be converted to integer");
            }

            traceSource.Information0(String.Format("Importing construction project in custom format [{0}]", result));
            return result;
        }
    }
}
