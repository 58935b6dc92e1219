/*
 * Keeps one DataImportConfig in step with the wizard's form properties. BindToProperties copies
 * the configuration onto the form, and BindToConfiguration copies the form back, so handlers that
 * save, run or edit call BindToConfiguration first. OnCreate builds the properties from the
 * dataImport config section, then restores the configuration from user settings or falls back to
 * defaults. The configuration is saved again to user settings on hide, and to or from XML files
 * through two menus. Start adds the chosen file's path to the reader and tracker elements and runs
 * the import. Three settings buttons build the selected part and let the user edit its XML.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Text;
using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.ImportExport;

using Nortavex.Connectivity.DataImport.Configuration;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Interactive import wizard that maps form properties to a DataImportConfig and back, saves it
    /// per user when hidden and restores it on create.
    /// </summary>
    public class ImportWizard : OverviewImport
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            // The keys given here are the ones OnFillToolBar looks up and OnMenuItemClick compares
            // against, so all three places must use the same strings.
            Menus.Add("SaveConfigurationAs",    "SaveConfiguration",    "folder_saveto",  "");
            Menus.Add("LoadConfiguration",      "LoadConfiguration",    "folder_open",    "");

            // These property names are read back by BindToConfiguration and set by
            // BindToProperties, so a rename has to be made in every place.
            Properties.Add("Runtime_UnifiedImport_CancelOnError", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,   true);
            Properties.Add("Runtime_UnifiedImport_SingleTransaction", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true);
            Properties.Add("Runtime_UnifiedImport_BatchSize", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true);
            Properties.Add("Runtime_UnifiedImport_ActivationAfterImport", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true);

            // The file path is not stored in DataImportConfig. It only becomes a Path child of the
            // reader and tracker elements when Start is clicked.
            Properties.Add("Runtime_UnifiedImport_FilePath", BusinessProperty.BusinessPropertyDataTypeEnum.tString, true);

            ListItems items = new ListItems(true);
            // AddEnum lists every ImportOption member; the value given only names the enum.
            items.AddEnum(ImportOption.CreateAlways, null);
            // The selected option is held as an integer and cast back to ImportOption in
            // BindToConfiguration.
            Properties.Add("Runtime_UnifiedImport_Options", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true).ListItems
                = items;

            // Null when the application config has no dataImport section; the list properties are
            // then created without config entries.
            DataImportSection dataImport = ConfigurationManager.GetSection("dataImport") as DataImportSection;

            // Reader, gateway and conversion lists get an empty first entry, so choosing it means
            // no part of that kind.
            AddListProperty<DataImportReaderElement>("Runtime_UnifiedImport_Reader", dataImport != null ? dataImport.Readers : null, true);
            AddListProperty<DataImportGatewayElement>("Runtime_UnifiedImport_Gateway", dataImport != null ? dataImport.Gateways : null, true);
            AddListProperty<DataImportConversionElement>("Runtime_UnifiedImport_Conversion", dataImport != null ? dataImport.Conversions : null, true);

            // The tracker list has no empty entry, so its first configured tracker is preselected.
            // BindToProperties at the end of OnCreate then overwrites that choice.
            AddListProperty<DataImportTrackerElement>("Runtime_UnifiedImport_Tracker", dataImport != null ? dataImport.Trackers : null, false);

            // A stored configuration that cannot be parsed is ignored and defaults are used
            // instead.
            try
            {
                // Same key that OnHide writes, so the wizard reopens with the settings it last had
                // when it was hidden.
                if (UserSettings.KeyExists("InteractiveImportConfiguration"))
                {
                    string xml = UserSettings.GetString("InteractiveImportConfiguration");
                    m_ImportConfig = new DataImportConfig(XElement.Parse(xml));
                }
            }
            catch
            { }

            if (m_ImportConfig == null)
            {
                // Defaults used when nothing was stored: cancel on error, batches of 20,
                // activation after import, and overriding existing data. SingleTransaction is not
                // set here.
                m_ImportConfig = new DataImportConfig();

                m_ImportConfig.CancelOnError = true;
                m_ImportConfig.BatchSize = 20;
                m_ImportConfig.ActivationAfterImport = true;
                m_ImportConfig.Option = ImportOption.OverrideExistingData;
                
                // If the section or its TextLogfileTracker entry is absent, the default has no
                // tracker.
                try
                {
                    m_ImportConfig.TrackerElement = new XElement("Tracker",
                        new XAttribute("name", "TextLogfileTracker"),
                        new XAttribute("class", dataImport.Trackers["TextLogfileTracker"].ElementType));
                }
                catch
                { }
            }

            // Runs last so the restored or default configuration replaces the first-entry
            // preselection made by AddListProperty.
            this.BindToProperties();
        }

        /// <summary>
        /// Creates an enum property listing the config section entries by name with their
        /// translation key. An optional empty entry comes first, and the first entry is
        /// preselected, so an empty entry makes "none" the default.
        /// </summary>
        private void AddListProperty<T>(string name, DataImportElementCollection<T> configSectionElementCollection, bool addEmptyElement)
            where T: DataImportElement
        {
            // The property is declared as an integer, but its value is an entry key, the element
            // name, which BindToConfiguration reads back with Convert.ToString.
            BusinessProperty prop = Properties.Add(name, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true);

            ListItems items = new ListItems(true);
            
            if (addEmptyElement)
            {
                // An empty key makes CreateImportConfigurationElement return null for that part.
                items.Add(String.Empty, String.Empty);
            }
            
            if (configSectionElementCollection != null)
            {
                foreach (DataImportElement element in configSectionElementCollection)
                {
                    // The key is the section element's name, which is also used to look it up in
                    // the section later. The display text is its translation key.
                    items.Add(element.Name, element.TranslationKey);
                }
            }

            prop.ListItems = items;

            // With no section entries and no empty entry, the value is left unset.
            if (items.Count > 0)
            {
                prop.Value = items[0].Key;
            }
        }

        protected override void OnFillToolBar()
        {
            base.OnFillToolBar();            
            
            // Guards against adding the buttons again when the toolbar is refilled.
            if (!Host.ToolBar.get_Exists("SaveConfigurationAs"))
            {
                // Adds the menu items that OnCreate registered.
                Host.ToolBar.Add(Menus["SaveConfigurationAs"], true);
                Host.ToolBar.Add(Menus["LoadConfiguration"], true);
            }
        }

        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);

            // The comparison is case-sensitive, and keys other than these two get no handling here
            // beyond the base call.
            if (String.Compare(Key, "SaveConfigurationAs") == 0)
            {
                // Form values are copied into the configuration first so the saved file matches
                // the screen.
                BindToConfiguration();

                // The default file name comes from m_ImportConfig.Name, which BindToConfiguration
                // sets to the gateway name. A gateway "X" suggests "X.xml", and an empty name
                // suggests ".xml".
                string fileName = FileDialog.SaveAsDialog("Import process configuration", m_ImportConfig.Name + ".xml", "", 
                    "Import configuration files (*.xml)|*.xml");

                // A null or empty file name writes nothing.
                if (!String.IsNullOrEmpty(fileName))
                {
                    // StreamWriter creates the file or overwrites an existing one.
                    using (StreamWriter st = new StreamWriter(fileName))
                    {
                        // This same serialized XML is what OnHide stores and the load branch reads
                        // back.
                        st.Write(m_ImportConfig.ToString());
                    }
                }
            }
            else if (String.Compare(Key, "LoadConfiguration") == 0)
            {
                // Loading replaces the whole configuration without calling BindToConfiguration
                // first, so edits on the form that were not saved are discarded.
                string fileName = FileDialog.OpenFile("", "Import configuration files (*.xml)|*.xml");

                if (!String.IsNullOrEmpty(fileName))
                {
                    // Errors while reading or parsing the file are not caught in this handler.
                    XDocument doc = XDocument.Load(fileName);

                    // Expects the document root to be named Import.
                    m_ImportConfig = new DataImportConfig(doc.Element("Import"));
                    // Refreshes the form so the list selections show the part names from the
                    // loaded file.
                    BindToProperties();
                }
            }
        }

        protected override void OnHide()
        {
            base.OnHide();

            // Errors while saving user settings are swallowed so closing the wizard never fails.
            try
            {
                // The form is bound first so the stored XML holds what was on screen when the
                // wizard closed.
                BindToConfiguration();
                UserSettings.SetValue("InteractiveImportConfiguration", m_ImportConfig.ToString());
                // The settings are only persisted by this Write call; SetValue alone is not
                // enough.
                UserSettings.Write();
            }
            catch
            { }
        }

        /// <summary>
        /// Copies form values into the configuration. A part element is recreated only when its
        /// selected name changes, so custom settings edited for an unchanged part are kept.
        /// </summary>
        protected virtual void BindToConfiguration()
        {
            // Guards against calls made before OnCreate has assigned the configuration.
            if (m_ImportConfig != null)
            {
                // The integer is cast to ImportOption without a range check.
                m_ImportConfig.Option = (ImportOption)Convert.ToInt32(Properties["Runtime_UnifiedImport_Options"].Value);
                m_ImportConfig.CancelOnError = Convert.ToBoolean(Properties["Runtime_UnifiedImport_CancelOnError"].Value);
                m_ImportConfig.SingleTransaction = Convert.ToBoolean(Properties["Runtime_UnifiedImport_SingleTransaction"].Value);
                m_ImportConfig.BatchSize = Convert.ToInt32(Properties["Runtime_UnifiedImport_BatchSize"].Value);
                m_ImportConfig.ActivationAfterImport = Convert.ToBoolean(Properties["Runtime_UnifiedImport_ActivationAfterImport"].Value);

                // The section is only used below when a selected part name differs from the
                // configuration.
                DataImportSection dataImport = ConfigurationManager.GetSection("dataImport") as DataImportSection;

                // For example, if the configuration has gateway "A" and the form shows "B", a new
                // element is built from B's section class. If the form still shows "A", the
                // element is left alone, custom settings included.
                string gwName = Convert.ToString(Properties["Runtime_UnifiedImport_Gateway"].Value);
                if (m_ImportConfig.GatewayName != gwName)
                {
                    // An empty gateway name yields a null element, and the configuration is then
                    // named "" as well.
                    m_ImportConfig.GatewayElement = CreateImportConfigurationElement<DataImportGatewayElement>(
                        gwName, "Gateway", dataImport.Gateways);
                    
                    // The configuration is named after the gateway, which gives the default file
                    // name when saving.
                    m_ImportConfig.Name = gwName;
                }

                // Same rule for the conversion: it is only rebuilt when the name differs.
                string convName = Convert.ToString(Properties["Runtime_UnifiedImport_Conversion"].Value);
                if (m_ImportConfig.ConversionName != convName)
                {
                    m_ImportConfig.ConversionElement = CreateImportConfigurationElement<DataImportConversionElement>(
                        convName, "Conversion", dataImport.Conversions);
                }

                // Same rule for the reader. OnPropertyChanged may have preselected it from the
                // file extension.
                string readerName = Convert.ToString(Properties["Runtime_UnifiedImport_Reader"].Value);
                if (m_ImportConfig.ReaderName != readerName)
                {
                    m_ImportConfig.ReaderElement= CreateImportConfigurationElement<DataImportReaderElement>(
                        readerName, "Reader", dataImport.Readers);
                }

                // Same rule for the tracker, looked up in the section's Trackers collection.
                string trackerName = Convert.ToString(Properties["Runtime_UnifiedImport_Tracker"].Value);
                if (m_ImportConfig.TrackerName != trackerName)
                {
                    m_ImportConfig.TrackerElement = CreateImportConfigurationElement<DataImportTrackerElement>(
                        trackerName, "Tracker", dataImport.Trackers);
                }
            }
        }

        /// <summary>
        /// Builds a part element carrying the name and implementing class from the config section.
        /// An empty name yields null, meaning no part of that kind is configured.
        /// </summary>
        private XElement CreateImportConfigurationElement<T>(string name, string elementName, DataImportElementCollection<T> configSectionElementCollection)
            where T:DataImportElement
        {
            if (!String.IsNullOrEmpty(name))
            {
                // For example, name "ExcelReader" with elementName "Reader" gives a Reader element
                // whose name is "ExcelReader" and whose class is that section entry's ElementType.
                return new XElement(elementName,
                    new XAttribute("name", name),
                    new XAttribute("class", configSectionElementCollection[name].ElementType));
            }
            else
            {
                // Null tells the configuration that no part of this kind is set.
                return null;
            }
        }

        /// <summary>
        /// Inverse of BindToConfiguration. Afterwards each list holds the configuration's part
        /// name, so an immediate BindToConfiguration finds no changed names and rebuilds nothing.
        /// </summary>
        protected virtual void BindToProperties()
        {
            // The enum is converted to its integer value to match the integer Options property.
            Properties["Runtime_UnifiedImport_Options"].Value = Convert.ToInt32(m_ImportConfig.Option);
            Properties["Runtime_UnifiedImport_CancelOnError"].Value = m_ImportConfig.CancelOnError;
            Properties["Runtime_UnifiedImport_SingleTransaction"].Value = m_ImportConfig.SingleTransaction;
            Properties["Runtime_UnifiedImport_BatchSize"].Value = m_ImportConfig.BatchSize;
            Properties["Runtime_UnifiedImport_ActivationAfterImport"].Value = m_ImportConfig.ActivationAfterImport;

            // List values are set to part names, the same keys AddListProperty gave the entries.
            Properties["Runtime_UnifiedImport_Reader"].Value = m_ImportConfig.ReaderName;
            Properties["Runtime_UnifiedImport_Gateway"].Value = m_ImportConfig.GatewayName;
            Properties["Runtime_UnifiedImport_Conversion"].Value = m_ImportConfig.ConversionName;
            Properties["Runtime_UnifiedImport_Tracker"].Value = m_ImportConfig.TrackerName;
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            // Only file-path changes are handled here; every other property falls through to the
            // base behaviour.
            base.OnPropertyChanged(sender, OldValue);

            // Choosing a file preselects the conversion and reader from its extension.
            if (sender.Name == "Runtime_UnifiedImport_FilePath")
            {
                // Read from the property again rather than from sender, so the stored value is
                // what gets used.
                string filePath = Convert.ToString(Properties["Runtime_UnifiedImport_FilePath"].Value);

                if (!String.IsNullOrEmpty(filePath))
                {
                    DataImportSection import = ConfigurationManager.GetSection("dataImport") as DataImportSection;

                    // GetExtension keeps the leading dot, so "C:\\in\\data.csv" gives ".csv". A
                    // file with no extension gives "", which IndexOf finds at position 0, so the
                    // first conversion with any extension list is chosen.
                    string extension = Path.GetExtension(filePath);

                    // The first conversion whose extension list contains the extension wins.
                    // IndexOf is a substring match, so ".xls" also matches a list holding ".xlsx".
                    foreach (DataImportConversionElement conv in import.Conversions)
                    {
                        if (conv.AssociatedFileExtensions != null && conv.AssociatedFileExtensions.IndexOf(extension) >= 0)
                        {
                            // Sets the conversion's name, the key BindToConfiguration reads to
                            // rebuild the conversion element.
                            Properties["Runtime_UnifiedImport_Conversion"].Value = conv.Name;
                            break;
                        }
                    }

                    // Extensions are compared case-sensitively, so ".XLS" leaves the reader
                    // unchanged.
                    if (extension == ".xls" || extension == ".xlsx")
                    {
                        // These reader names must match entries in the section's Readers list.
                        // Other extensions, such as ".xlsm" which the file dialog offers, leave
                        // the reader unchanged.
                        Properties["Runtime_UnifiedImport_Reader"].Value = "ExcelReader";
                    }
                    else if (extension == ".csv")
                    {
                        Properties["Runtime_UnifiedImport_Reader"].Value = "TextFileReader";
                    }
                    else if (extension == ".xml")
                    {
                        Properties["Runtime_UnifiedImport_Reader"].Value = "XmlFileReader";
                    }
                }
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // Only Click events are handled, and buttons are told apart by control name.
            base.OnControlEvent(sender, e);
            
            if (e.Name == ControlEventArg.ControlEventNameCode.Click.ToString())
            {
                if (sender.Name == "btnSelectFile")
                {
                    // The Any Files filter lets a file with any extension be picked, in which case
                    // the reader preselection below may not apply.
                    string fileName = FileDialog.OpenFile("", "Microsoft Excel Files (*.xls, *.xlsx, *.xlsm)|*.xls;*.xlsx;*.xlsm|CSV Files (*.csv)|*.csv|XML Files (*.xml)|*.xml|Any Files (*.*)|*");

                    if (!String.IsNullOrEmpty(fileName))
                    {
                        // Writes the property that OnPropertyChanged checks to preselect the
                        // conversion and reader.
                        Properties["Runtime_UnifiedImport_FilePath"].Value = fileName;
                    }
                }
                else if (sender.Name == "btnStart")
                {
                    this.ExecuteAsInteractive<IInteractive>(i =>
                    {
                        try
                        {
                            // Binds first so changed part selections are rebuilt as elements
                            // before the paths are added.
                            BindToConfiguration();

                            DataImportConfig dataImportConfig = new DataImportConfig(XElement.Parse(m_ImportConfig.ToString()));

                            // The file path comes from the form, not from the configuration.
                            string filePath = Convert.ToString(this.Properties["Runtime_UnifiedImport_FilePath"].Value);

                            // Any stored Path is replaced so the reader always uses the file
                            // chosen now; an empty file path leaves no Path.
                            if (m_ImportConfig.ReaderElement != null)
                            {
                                XElement pathElement = m_ImportConfig.ReaderElement.Element("Path");

                                if (pathElement != null)
                                {
                                    pathElement.Remove();
                                }

                                if (!String.IsNullOrEmpty(filePath))
                                {
                                    m_ImportConfig.ReaderElement.Add(new XElement("Path", filePath));
                                }
                            }

                            // The tracker gets the folder of the input file as its Path.
                            if (m_ImportConfig.TrackerElement != null)
                            {
                                XElement pathElement = m_ImportConfig.TrackerElement.Element("Path");

                                if (pathElement != null)
                                {
                                    pathElement.Remove();
                                }

                                if (!String.IsNullOrEmpty(filePath))
                                {
                                    // The tracker gets the folder rather than the file, so
                                    // "C:\\in\\data.csv" gives the Path "C:\\in".
                                    m_ImportConfig.TrackerElement.Add(new XElement("Path", Path.GetDirectoryName(filePath)));
                                }
                            }

                            // The import is run with m_ImportConfig as it stands after the path
                            // edits above.
                            InteractiveDataImport import = new InteractiveDataImport(base.Application.StartItem, m_ImportConfig);
                            import.Execute();
                        }
                        catch (Exception ex)
                        {
                            // Any failure in this block is reported with this message, whether it
                            // came from binding, building or running the import. Only the inner
                            // exception's message is kept.
                            throw new OblaTec.BW2Global.BW2Exception("Failed to serialize configuration: " + 
                                ex.Message);
                        }

                    }, null);
                }
                else if ((sender.Name == "btnGatewayCustomSettings") ||
                         (sender.Name == "btnConversionCustomSettings") ||
                         (sender.Name == "btnReaderCustomSettings"))
                {
                    // The three settings buttons share one flow: build the selected part, edit its
                    // XML, then store the result as that part's element.
                    this.ExecuteAsInteractive<IInteractive>(i =>
                    {
                        try
                        {
                            // Binds first so the builder sees the current selections. A part whose
                            // name changed is rebuilt before its XML is edited.
                            BindToConfiguration();

                            // The builder builds parts from the configuration as it stands after
                            // the bind above.
                            DataImportBuilder builder = new DataImportBuilder(Portal, m_ImportConfig);
                            DataImportSection dataImport = ConfigurationManager.GetSection("dataImport") as DataImportSection;

                            // Stays null for conversions and readers, which makes
                            // EditConfigurationXml open the generic editor.
                            string editorGuid = null;

                            XElement importConfigurationElement = null;

                            // Only gateways can name their own editor; conversions and readers
                            // always use the default editor.
                            if (sender.Name == "btnGatewayCustomSettings")
                            {
                                // A gateway without a section entry also falls back to the generic
                                // editor.
                                if (dataImport.Gateways[m_ImportConfig.GatewayName] != null)
                                {
                                    editorGuid = dataImport.Gateways[m_ImportConfig.GatewayName].ConfigurationEditor;
                                }
                                
                                // The built gateway supplies its current settings as XML through
                                // ConfigurationXml.
                                IGateway gw = builder.BuildGateway();

                                if (gw != null)
                                {
                                    importConfigurationElement = gw.ConfigurationXml;
                                }
                            }
                            else if (sender.Name == "btnConversionCustomSettings")
                            {
                                Conversion c = builder.BuildConversion();

                                if (c != null)
                                {
                                    importConfigurationElement = c.ConfigurationXml;
                                }
                            }
                            else if (sender.Name == "btnReaderCustomSettings")
                            {
                                Reader r = builder.BuildReader();

                                if (r != null)
                                {
                                    importConfigurationElement = r.ConfigurationXml;
                                }
                            }

                            // When no part was built, no editor is opened and the configuration is
                            // left unchanged.
                            if (importConfigurationElement != null)
                            {
                                string xml = EditConfigurationXml(importConfigurationElement, editorGuid);

                                // Null means the editor dialog was not confirmed, so the
                                // configuration is left as it was.
                                if (xml != null)
                                {
                                    if (sender.Name == "btnGatewayCustomSettings")
                                    {
                                        // The edited XML replaces the whole part element.
                                        // Malformed XML makes XElement.Parse throw, which is
                                        // caught below and rethrown.
                                        m_ImportConfig.GatewayElement = XElement.Parse(xml);
                                    }
                                    else if (sender.Name == "btnConversionCustomSettings")
                                    {
                                        m_ImportConfig.ConversionElement = XElement.Parse(xml);
                                    }
                                    else if (sender.Name == "btnReaderCustomSettings")
                                    {
                                        m_ImportConfig.ReaderElement = XElement.Parse(xml);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The message names the gateway even when a conversion or reader was
                            // being edited.
                            throw new OblaTec.BW2Global.BW2Exception("Failed to change gateway configuration: " + ex.Message);
                        }
                    }, null);
                }
            }
        }

        /// <summary>
        /// Overload that always opens the generic editor.
        /// </summary>
        private string EditConfigurationXml(XElement configurationElement)
        {
            return EditConfigurationXml(configurationElement, null);
        }

        /// <summary>
        /// Opens a modal editor on a copy of the XML and returns the edited XML, or null unless the
        /// dialog ends with OK. The editor item is always closed.
        /// </summary>
        private string EditConfigurationXml(XElement configurationElement, string editorGuid)
        {
            // Stays null unless the dialog returns OK.
            string result = null;
            BusinessItem item = null;

            // With no editor GUID the generic editor is used; otherwise a dashboard editor hosts
            // the object the GUID names.
            if (String.IsNullOrEmpty(editorGuid))
            {
                item = Portal.CreateItem("fb0d4ff5-4b9a-4447-ba5f-ff5e7310b585", false); // ImportWizard Config Editor
            }
            else
            {
                item = Portal.CreateItem("806bca91-bec6-472c-a679-c3f2942be033", false); // Dynamic Config Editor
                (item as DashBoardConfigurationEditor).ConfigurationObjectGuid = editorGuid;
            }

            try
            {
                (item as IElementConfigurationEditor).ConfigurationXml = configurationElement.ToString(SaveOptions.None);

                // Any result other than OK leaves the result null, so the callers keep the
                // configuration as it was.
                if (item.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                {
                    result = (item as IElementConfigurationEditor).ConfigurationXml;
                }
            }
            finally
            {
                // Closing in finally releases the editor item even when setting the XML or showing
                // the dialog throws.
                item.Close();
            }

            return result;
        }

        /// <summary>
        /// The configuration shared by every handler. It is set in OnCreate and replaced when a
        /// file is loaded.
        /// </summary>
        private DataImportConfig            m_ImportConfig;
    }
}
