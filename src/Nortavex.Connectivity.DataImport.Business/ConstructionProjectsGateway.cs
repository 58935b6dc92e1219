/*
 * Imports construction projects from an XML document: each project element becomes a project item
 * with construction-site data, codes, identifiers, team and employee members, partner accounts and
 * contacts. The constructor reads the registry and gateway settings, and Import checks the option
 * and the team, resets the resolvers and hands the document to ImportItems. ImportItems opens a DB
 * script with a transaction, imports each project into it through ImportConstructionProject, and
 * executes the script after each written project unless SingleTransaction is set. Every write goes
 * into the shared m_DBScript, and the resolvers remember items already queued in it with id 0, so
 * later projects reuse them instead of creating duplicates. ImportAccounts returns account ids
 * that ImportContacts needs, and both register relations that CreateProjectAccounts then turns
 * into project partner items.
 */
using System;
using System.Data;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser.Infos;
using Nortavex.Business;
using System.Collections;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Business.Common;
using System.Data.SqlTypes;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Construction project gateway whose constructor throws unless BatchSize is 1 and both
    /// registry identifier groups, GA and CRB, are non-zero, so every constructed instance has both
    /// group ids set.
    /// </summary>
    public class ConstructionProjectsGateway : Gateway
    {
        /// <summary>
        /// Language code passed to the language resolver and the identifier service; the caption
        /// column of newly created codes and partner types is also derived from it through
        /// ResolveSystemLanguageCode.
        /// </summary>
        private readonly string m_LanguageCode = "D";
        /// <summary>
        /// Shared lookup for the dimension codes of the five business objects registered in the
        /// constructor; codes are keyed by code plus business object id, and codes created during a
        /// batch are registered with id 0 until the script is executed and the resolver is
        /// re-initialized.
        /// </summary>
        private CodeResolver m_CodeResolver;

        /// <summary>
        /// Finds existing accounts by external key; ImportAccounts registers each account it
        /// handles under the external key and address fields, so a company seen again later in the
        /// same run resolves to the same account.
        /// </summary>
        private ConstructionProjectAccountResolver m_AccountResolver;
        /// <summary>
        /// One contact resolver per account, created on first use in ImportContacts and kept for
        /// the rest of the import; InitializeMappingTables empties it at the start of each Import.
        /// </summary>
        private Dictionary<ItemUniqueId, ConstructionProjectContactResolver> m_ContactResolvers;
        private LanguageCodeResolver m_LanguageCodeResolver;
        /// <summary>
        /// Collects the project-to-account and project-to-contact relations of the current project:
        /// ImportAccounts initializes it with the project id, ImportAccounts and ImportContacts
        /// register relations, and CreateProjectAccounts reads them back.
        /// </summary>
        private ProjectAccountResolver m_ProjectAccountResolver;

        /// <summary>
        /// Creates identifiers and identifier links in the DB script; ImportItems replaces it with
        /// a new instance after each executed batch.
        /// </summary>
        protected IIdentifierService IdentifierService;

        #region Internal variables

        // Prefix for project code
        private string m_ProjectCodePrefix = "BB_";

        // Construction state codes for project
        // S24
        private readonly string m_ConstructionCodeStateGUID = "6c3ef7c5-570d-4d09-8d51-dd8b01da7044";

        // Gebäudetypen
        // S16
        private readonly string m_ConstructionCodeTypeGUID = "a166843d-58dd-4195-a948-b5176aab4cbd";

        // Project code for all his Construction project
        private const string MainProjectGroupCode = "BB_CPC";

        // Project group name for all his Construction project
        private const string MainProjectGroupName = "Construction project codes";

        // Project account relations detector
        private readonly string m_AccountRelationsGUID = "031a32e9-5c62-4499-80c2-d7add9e482f1";

        // Project contact relations detector
        private readonly string m_ContactRelationsGUID = "febf1cd4-396b-463f-8344-e0fde05e814e";

        // Account verification wizard
        private readonly string m_AccountWizardGUID = Nortavex.Business.Constants.Accounts.Objects.AccountWizard.Guid;

        // Contact verification wizard
        private readonly string m_ContactWizardGUID = Nortavex.Business.Constants.Accounts.Objects.ContactWizard.Guid;

        // Execution persona role type identifier
        private long m_PersonnelRoletype_ID = 0;

        // Execution persona code
        private string m_PersonnelRoletype_Code = String.Empty;

        // Default execution persona identifier
        private long m_Default_Execution_Personnel_ID = 0;

        // Default project persona identifier
        private long m_Default_Project_Personnel_ID = 0;

        // Project team identifier
        private long m_TeamID = 0;

        // Default person from first contact
        private long m_Default_FirstContact_ID = 0;

        // Payer
        private long m_Company_ID = 0;

        // Delivery
        private long m_CompanySite_ID = 0;

        // Import format of the construction projects
        private int m_FormatType;

        /// <summary>
        /// Pairs of partner type code and identifier parsed from the ProjectPartnerTypeIdentifiers
        /// setting; when the setting is absent the collection stays empty and
        /// AssignAccountIdentifiers links nothing.
        /// </summary>
        private ProjectPartnerTypeIdentifierCollection m_PartnerTypeIdentifiers = new ProjectPartnerTypeIdentifierCollection();

        // Valid import option for project account
        private ImportOption m_AccountImportOption = ImportOption.OverrideExistingData;

        // Valid import option for account contact
        private ImportOption m_ContactImportOption = ImportOption.OverrideExistingData;

        // Flag for usage validation
        private bool m_AccountInteractiveCheck = true;

        // Flag for usage validation
        private bool m_ContactInteractiveCheck = true;

        /// <summary>
        /// Parent group for identifiers parsed from projectdetail elements; read from the registry
        /// and required to be non-zero.
        /// </summary>
        private long m_GAIdentifierID;
        /// <summary>
        /// Parent group for identifiers parsed from projectcategory and projectcraft elements; also
        /// required to be non-zero.
        /// </summary>
        private long m_CRBIdentifierID;

        /// <summary>
        /// Script that collects every write of the current batch. ImportItems creates, executes and
        /// disposes it; all other import methods only queue statements into it, so they can run
        /// only while ImportItems has one open.
        /// </summary>
        protected OblaTec.BW2Browser.Database.DBScript m_DBScript;

        #endregion


        /// <summary>
        /// Registers the code objects, checks the registry groups, reads the gateway settings and
        /// then creates the resolvers that need the format type and project code prefix, which is
        /// why these come last. A setting that fails to convert, or a missing or empty
        /// ConstructionProject_ImportFormat, is reported through _OnError and rethrown, so no
        /// gateway is built from a partial configuration.
        /// </summary>
        public ConstructionProjectsGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Constants.Projects.Objects.ConstructionProject.Guid;
            m_CodeResolver = new CodeResolver(p);
            // All five code objects are registered here so that states, building types, groups,
            // main groups and partner types can later be found by their code.
            m_CodeResolver.AddCode(m_ConstructionCodeStateGUID);
            m_CodeResolver.AddCode(m_ConstructionCodeTypeGUID);
            m_CodeResolver.AddCode(Constants.Projects.Objects.ProjectGroup.Guid);
            m_CodeResolver.AddCode(Constants.Projects.Objects.ProjectMainGroup.Guid);
            m_CodeResolver.AddCode(Constants.Projects.Objects.ProjectPartnerType.Guid);
            m_LanguageCodeResolver = new LanguageCodeResolver(p, m_LanguageCode);
            IdentifierService = new IdentifierService(m_Portal, m_LanguageCode);

            // Both registry values are checked before any setting is read, because
            // ParseIdentifiers attaches each parsed identifier to one of these two parent groups.
            m_GAIdentifierID = Constants.Projects.Registry.ConstructionProjectImportIdentifierGa.ValueId;
            if (m_GAIdentifierID == 0)
            {
                throw new Exception($"Parent identifiers group 'GA' is not defined in the Registry. Import cancelled");
            }

            m_CRBIdentifierID = Constants.Projects.Registry.ConstructionProjectImportIdentifierCrb.ValueId;
            if (m_CRBIdentifierID == 0)
            {
                throw new Exception($"Parent identifiers group 'CRB' is not defined in the Registry. Import cancelled");
            }

            // Built before the settings are parsed because it needs only the relation object GUID.
            m_ProjectAccountResolver = new ProjectAccountResolver(p, m_AccountRelationsGUID);

            try
            {
                // Each optional setting overrides its field default only when the element exists;
                // a value that does not convert, such as "abc" for Default_Personnel_ID, throws
                // and ends in the catch below.
                XElement element = config.GatewayElement.Element("Default_Personnel_ID");
                if (element != null)
                    m_Default_Execution_Personnel_ID = Convert.ToInt64(element.Value);

                element = config.GatewayElement.Element("Default_Project_Personnel_ID");
                if (element != null)
                    m_Default_Project_Personnel_ID = Convert.ToInt64(element.Value);

                element = config.GatewayElement.Element("ProjectCode_Prefix");
                if (element != null)
                    m_ProjectCodePrefix = element.Value;

                // The role type id is also translated to its Dimension_Code, which
                // GetResponsibleEmployees compares with each companyrole's roletype_code; if the
                // query finds no row the code stays empty, and employees are then looked up by the
                // project's own postcode.
                element = config.GatewayElement.Element("Personnel_Roletype_ID");
                if (element != null)
                {
                    m_PersonnelRoletype_ID = Convert.ToInt64(element.Value);
                    object result = m_Portal.GetSQLValue("SELECT Dimension_Code from terpDimensions WHERE Dimension_ID=" + BW2GlobalModule.CDBStr(m_PersonnelRoletype_ID));
                    if (result != null)
                        m_PersonnelRoletype_Code = result.ToString();
                }

                element = config.GatewayElement.Element("Default_FirstContact_ID");
                if (element != null)
                    m_Default_FirstContact_ID = Convert.ToInt64(element.Value);

                // Parsed into the partner type to identifier pairs used by
                // AssignAccountIdentifiers.
                element = config.GatewayElement.Element("ProjectPartnerTypeIdentifiers");
                if (element != null)
                {
                    m_PartnerTypeIdentifiers = ProjectPartnerTypeIdentifierCollection.Parse(element.Value);
                }

                element = config.GatewayElement.Element("Account_InteractiveCheck");
                if (element != null)
                    m_AccountInteractiveCheck = Convert.ToBoolean(element.Value);

                element = config.GatewayElement.Element("Contact_InteractiveCheck");
                if (element != null)
                    m_ContactInteractiveCheck = Convert.ToBoolean(element.Value);

                element = config.GatewayElement.Element("Account_ImportOption");
                if (element != null)
                {
                    // Comparison ignores case; an unrecognized value keeps the default
                    // OverrideExistingData.
                    if (String.Compare(element.Value, ImportOption.IgnoreExistingData.ToString(), true) == 0)
                        m_AccountImportOption = ImportOption.IgnoreExistingData;
                    if (String.Compare(element.Value, ImportOption.OverrideExistingData.ToString(), true) == 0)
                        m_AccountImportOption = ImportOption.OverrideExistingData;
                }

                element = config.GatewayElement.Element("Contact_ImportOption");
                if (element != null)
                {
                    if (String.Compare(element.Value, ImportOption.IgnoreExistingData.ToString(), true) == 0)
                        m_ContactImportOption = ImportOption.IgnoreExistingData;
                    if (String.Compare(element.Value, ImportOption.OverrideExistingData.ToString(), true) == 0)
                        m_ContactImportOption = ImportOption.OverrideExistingData;
                }

                // Company and site ids written onto projects by ImportProjectData; the site is
                // written only when the company is also configured.
                element = config.GatewayElement.Element("Project_Company_ID");
                if (element != null)
                    m_Company_ID = Convert.ToInt64(element.Value);

                element = config.GatewayElement.Element("Project_CompanySite_ID");
                if (element != null)
                    m_CompanySite_ID = Convert.ToInt64(element.Value);

                // The format type is mandatory: it is passed to every resolver and written as the
                // source column of every mapping row, so an absent or empty element throws instead
                // of leaving the field at 0.
                element = config.GatewayElement.Element("ConstructionProject_ImportFormat");
                if (element != null && !string.IsNullOrEmpty(element.Value))
                    m_FormatType = Convert.ToInt32(element.Value);
                else
                    throw new ArgumentException("Construction project import format is undefined. Import cancelled");
            }
            catch (Exception ex)
            {
                // Reported before the exception is rethrown, so the configuration problem reaches
                // the import log even though construction fails.
                _OnError(this, "Invalid gateway configuration:" + ex.Message);
                throw ex;
            }

            // With BatchSize 1, ImportItems executes the script after each written project unless
            // SingleTransaction is set, so the error path, which disposes the open script,
            // discards only the statements of the failing project.
            if (config.BatchSize != 1)
            {
                throw new Exception("Batchsize for construction project import should be equal to 1. Import cancelled");
            }

            // Project resolver keyed on the external id; it takes the format type and the prefix,
            // so it is created after both settings are known.
            m_ItemResolver = new ConstructionProjectResolver(p, m_FormatType, m_ProjectCodePrefix);
            // Account resolver with Account_ID as key field and six address fields; ImportAccounts
            // registers entries as external key followed by last name, street, house number,
            // postal code, city and phone.
            m_AccountResolver = new ConstructionProjectAccountResolver(p, "Account_ID", new string[] { "Account_LastName", "Account_Street", "Account_HouseNumber", "Account_PostalCode", "Account_City", "Account_Phone1" }, m_AccountRelationsGUID, m_FormatType);
            m_ContactResolvers = new Dictionary<ItemUniqueId, ConstructionProjectContactResolver>();
        }

        /// <summary>
        /// Re-initializes the code, account and language resolvers and drops all cached contact
        /// resolvers, so a second Import on the same gateway does not reuse per-account contact
        /// lookups from an earlier run. The project-account resolver is instead re-initialized once
        /// per project in ImportAccounts.
        /// </summary>
        private void InitializeMappingTables()
        {
            m_CodeResolver.Initialize();
            m_AccountResolver.Initialize();
            m_ContactResolvers = new Dictionary<ItemUniqueId, ConstructionProjectContactResolver>();
            m_LanguageCodeResolver.Initialize();
        }

        /// <summary>
        /// Checks run in a fixed order: the CreateAlways option is rejected with an exception, a
        /// canceled import returns silently, and CheckBaublattTeam must succeed because it sets
        /// m_TeamID, which AssignEmployees adds as manager to each new project.
        /// </summary>
        public override void Import(XDocument XMLData)
        {
            if (ImportOption == ImportOption.CreateAlways)
            {
                throw new Exception("Import option 'Create data' is not supported at Construction projects import");
            }

            if (Canceled)
                return;

            if (!CheckBaublattTeam())
            {
                throw new Exception("Team 'Baublatt' must exist to append to Baublatt Projects");
            }

            // Kept in the inherited m_XMLData field; ImportItems receives the same document as its
            // argument.
            m_XMLData = XMLData;
            int progress = 0;
            _OnProgress(progress, m_Portal.Translation.GetFieldCurrentCaption("Preparing...", null));

            _OnAction(this, "Import of Construction Projects starts");

            // initialize mapping tables
            InitializeMappingTables();

            // A cancel during ImportItems stops the loop after the current project, and the
            // canceled message below then replaces the completion message.
            ImportItems(XMLData);

            if (Canceled == true)
            {
                _OnAction(this, "Import of Construction Projects is canceled");
                return;
            }

            _OnAction(this, "Import of Construction Projects complete");
        }        

        /// <summary>
        /// Every project element anywhere under the root is imported in document order into the
        /// open DB script; a new script with a transaction is opened for the first project and
        /// again after each executed or discarded script. An empty document returns before any
        /// script is created. A failing project either ends the whole import when CancelOnError is
        /// set or discards the open script and continues with the next project.
        /// </summary>
        protected override void ImportItems(XDocument XMLData)
        {
            IEnumerable<XElement> projects = XMLData.Root.Descendants("project");
            // Counted once up front so progress can be reported as a percentage of all projects.
            int itemCount = projects.Count();
            if (itemCount == 0)
                return;

            // importedCount counts each project that returned from ImportConstructionProject,
            // ignored ones included, and drives progress; batchCount counts only projects actually
            // written, and batchFirstItem holds its value at the moment the current script was
            // opened.
            int importedCount = 0;
            int batchCount = 0;
            int batchFirstItem = 0;

            double progress = 0;
            bool newScript = true;

            try
            {
                foreach (XElement project in projects)
                {
                    if (Canceled == true)
                        break;

                    if (newScript)
                    {
                        // Each script begins a transaction that is committed when the script is
                        // executed; automatic cache updates and server events are switched off
                        // while the statements are queued.
                        m_DBScript = m_Portal.CreateDBScript();
                        m_DBScript.AddBeginTransaction();
                        m_DBScript.AddCommitAllTransactionsOnExecute();
                        m_DBScript.AutomaticCacheUpdate = false;
                        m_DBScript.SuppressServerEvents = true;
                        newScript = false;
                    }

                    try
                    {
                        // batchCount is passed by reference and grows by one only when the project
                        // was written rather than ignored.
                        ImportConstructionProject(project, ref batchCount);
                        importedCount++;

                        // report progress
                        progress = Math.Truncate(((double)importedCount / itemCount) * 100);
                        // Worked example: with 8 projects, after the third one progress is
                        // Math.Truncate(3 / 8 * 100) = Math.Truncate(37.5) = 37.
                        _OnProgress(progress, String.Format("{0}: {1}/{2}", m_Portal.Translation.GetFieldCurrentCaption("Processing", null), importedCount, itemCount));

                        // With BatchSize 1, batchCount 1 and batchFirstItem 0 give 1 - 0 == 1, so
                        // the script is executed after each written project; an ignored project
                        // leaves batchCount unchanged and keeps the same script open. With
                        // SingleTransaction set this branch never runs and the script is executed
                        // after the loop.
                        if (SingleTransaction == false && batchCount - batchFirstItem == BatchSize)
                        {
                            // dont' forget to save the remaining items
                            m_DBScript.Execute();
                            m_DBScript.Dispose();
                            m_DBScript = null;

                            // The code resolver is re-initialized and a fresh IdentifierService is
                            // created after execution, so the next script does not start from
                            // registrations made against the executed one.
                            m_CodeResolver.Initialize();
                            IdentifierService = new IdentifierService(m_Portal, m_LanguageCode);

                            newScript = true;
                            // The next batch is counted from here.
                            batchFirstItem = batchCount;
                        }

                    }
                    catch (Exception ex)
                    {
                        // With CancelOnError the exception leaves the loop, and the finally block
                        // disposes the open script without executing it, so none of its statements
                        // are written.
                        if (CancelOnError)
                        {
                            throw ex;
                        }
                        else
                        {
                            // Disposing without Execute drops every statement queued in the
                            // current script; batchCount is reset to its value when the script was
                            // opened, and the next project starts a new script.
                            m_DBScript.Dispose();
                            m_DBScript = null;

                            newScript = true;
                            batchCount = batchFirstItem;
                            _OnError(this, ex.Message);
                        }
                    }
                }

                // save unsaved items
                if (newScript == false && batchCount > 0)
                {
                    // batchCount counts written projects over the whole run, so this runs whenever
                    // any project was written and a script is still open, for example under
                    // SingleTransaction; otherwise the finally block disposes the open script
                    // unexecuted.
                    m_DBScript.Execute();
                    m_DBScript.Dispose();
                    m_DBScript = null;
                }
            }
            finally
            {
                // dont' forget to destroy the DBScript if canceled and transaction not started
                if (m_DBScript != null)
                {
                    // Also covers a cancel or an exception that leaves a script open; disposing it
                    // without Execute leaves its statements unwritten.
                    m_DBScript.Dispose();
                    m_DBScript = null;
                }
            }
        }

        /// <summary>
        /// Finds or creates the project, fills its data and queues it, then, for new projects only,
        /// records the code mapping and members; for every project it imports identifiers,
        /// accounts, contacts and project partners before raising the create or update event and
        /// closing the item. importedCount is the caller's batchCount and increases only when a
        /// project item was written. Any exception inside the try is reported as a missed item and
        /// rethrown to ImportItems.
        /// </summary>
        private void ImportConstructionProject(XElement constructionProject, ref int importedCount)
        {
            // A project without an externid attribute throws here, outside the try below, so it
            // reaches ImportItems without a missed-item event.
            string externId = constructionProject.Attribute("externid").Value;

            // m_Fields and m_Items hold the key field name and value that GetItemKeys turns into
            // the event keys; the value is the prefixed code, for example prefix BB_ and externid
            // 4711 give BB_4711.
            m_Fields.Clear();
            m_Fields.Add(0, "Project_Code");

            m_Items.Clear();
            string projectCode = m_ProjectCodePrefix + externId;
            m_Items.Add("Project_Code", projectCode);

            BusinessItem bItem = null;
            try
            {
                // True only for a newly created project; an existing project returns false with an
                // opened item, and a project already queued earlier in this run or excluded by the
                // import option returns false with bItem null.
                bool newItem = GetBusinessItem(ref bItem, externId);
                if (bItem != null)
                {
                    ImportProjectData(bItem, constructionProject);

                    // Only the first resolved employee becomes the execution person; all of them
                    // are added as members by AssignEmployees, and only for new projects.
                    List<long> employeeIds = GetResponsibleEmployees(constructionProject);
                    if (employeeIds.Count > 0)
                        bItem.Properties["Project_Execution_Personnel_ID"].ManagedValue = employeeIds[0];

                    // When configured, the project person is overwritten on every import, new or
                    // existing project alike.
                    if (m_Default_Project_Personnel_ID != 0)
                        bItem.Properties["Project_Personnel_ID"].ManagedValue = m_Default_Project_Personnel_ID;

                    // The project is queued before the following inserts because for a new project
                    // they refer to it through its unique id, not a database id.
                    bItem.SaveToDBScript(m_DBScript);

                    if (newItem)
                    {
                        // For a new item ID is 0, so the mapping row and the member rows refer to
                        // the project through this ResolveID built from its unique id.
                        ResolveID projectId = new ResolveID(bItem.UniqueId, true);

                        // update additional resolv table
                        CreateConstructionProjectCodeMapping(externId, projectId);

                        // project members resolv via a relation table

                        AssignEmployees(projectId, employeeIds);
                    }

                    // Identifier errors are reported inside ImportIdentifiers and do not fail the
                    // project.
                    ImportIdentifiers(bItem.UniqueId, constructionProject);

                    // ToList evaluates the lazy ParseAccounts query once, so all accounts are
                    // parsed before the wizard or the resolvers run.
                    List<ConstructionProjectPartnerAccount> baublattAccounts = ParseAccounts(constructionProject).ToList();
                    // One wizard instance serves both the account and the contact checks of this
                    // project.
                    VerificationWizard wizard = new VerificationWizard(m_Portal);

                    // ImportAccounts returns the external company id to account id pairs that
                    // ImportContacts uses to find each contact's account; account errors are
                    // reported per account, while a contact error is rethrown and fails the whole
                    // project.
                    ImportContacts(constructionProject, ImportAccounts(bItem, baublattAccounts, wizard), wizard);

                    // Runs last because it reads the relations that ImportAccounts and
                    // ImportContacts registered in m_ProjectAccountResolver.
                    CreateProjectAccounts(bItem, constructionProject.Attribute("title").Value);

                    if (newItem)
                    {
                        // The create event passes id 0 with the business object id and GUID, while
                        // the update event below passes bItem.ID.
                        ItemImportEventArgs eventArgs = new ItemImportEventArgs(null, GetItemKeys(m_Items), new ItemUniqueId(0, bItem.BusinessObject.ID, bItem.GUID));
                        _OnCreateItem(bItem, eventArgs);
                    }
                    else
                    {
                        ItemImportEventArgs eventArgs = new ItemImportEventArgs(null, GetItemKeys(m_Items), new ItemUniqueId(bItem.ID, bItem.BusinessObject.ID, bItem.GUID));
                        _OnUpdateItem(bItem, eventArgs);
                    }

                    // Closes the item into the script after the events; the finally block only
                    // closes items not closed this way.
                    bItem.CloseToDBScript(m_DBScript);

                    importedCount++;
                }
                else
                {
                    // Projects returned without an item are reported as ignored and leave the
                    // batch count unchanged.
                    _OnIgnoreItem(constructionProject, null);
                }
            }
            catch (Exception ex)
            {
                string[] itemKeys = GetItemKeys(m_Items);
                ItemImportEventArgs eventArgs = new ItemImportEventArgs(ex.Message, itemKeys);
                _OnMissItem(constructionProject, eventArgs);
                throw;
            }
            finally
            {
                // Closes an item still open after an exception so it is not left open when the
                // project fails.
                if (bItem != null && !bItem.IsClosed)
                    bItem.Close();
            }
        }

        #region Additional DB objects

        private void CreateConstructionProjectCodeMapping(string externalId, ResolveID resolveId)
        {
            string projectId = resolveId.ResolverString(m_DBScript);

            m_DBScript.AddSQL(String.Format(@"INSERT INTO terpConstructionProjectImport
(ConstructionProjectImport_ExternalKey, ConstructionProjectImport_Source, ConstructionProjectImport_Project_ID)
VALUES (@1, {0}, {1})", m_FormatType, projectId), externalId);
        }

        // this method should be overridden to import project specific data
        protected virtual void CreateProjectAccounts(BusinessItem bItem, string title)
        {
            // Each relation collected for this project becomes a project partner: entries with Id
            // 0 create a new partner item, existing ones are checked against the relation and at
            // most get a missing contact filled in. Entries without an account are skipped, and
            // any error is reported per entry without stopping the others or the project.
            foreach (var account in m_ProjectAccountResolver.GetProjectAccounts())
            {
                if (account.AccountID == null)
                    continue;

                BusinessItem bProjectAccount = null;

                try
                {
                    if (account.Id == 0)
                    {
                        bProjectAccount = m_Portal.CreateItem(Constants.Projects.Objects.ProjectPartner.Guid);
                        // A project created in this run has ID 0, so the partner refers to it
                        // through its unique id.
                        if (bItem.ID == 0)
                            bProjectAccount.Properties["ProjectAccount_Project_ID"].ManagedValue = new ResolveID(bItem.UniqueId, true);
                        else
                            bProjectAccount.Properties["ProjectAccount_Project_ID"].ManagedValue = bItem.ID;

                        // update known properties
                        if (account.AccountID != null)
                            bProjectAccount.Properties["ProjectAccount_Account_ID"].ManagedValue = account.AccountID;
                        if (account.ContactID != null)
                            bProjectAccount.Properties["ProjectAccount_AccountContact_ID"].ManagedValue = account.ContactID;
                        // The partner type comes from the code resolver or is created on the fly,
                        // as ImportPartnerType shows.
                        object type = ImportPartnerType(account.AccountTypeCode, account.AccountTypeName);
                        if (type != null)
                            bProjectAccount.Properties["ProjectAccount_Type_Dimension_ID"].ManagedValue = type;

                        bProjectAccount.SaveAndCloseToDBScript(m_DBScript);
                    }
                    else
                    {
                        // An existing partner must match the relation in project, account and type
                        // code; any mismatch throws and is reported for this entry.
                        bProjectAccount = m_Portal.OpenItem(account.Id, Constants.Projects.Objects.ProjectPartner.Id);
                        bProjectAccount.SuppressPropertyChanged = true;

                        // validate
                        if (Convert.ToInt64(bProjectAccount.Properties["ProjectAccount_Project_ID"].Value) != bItem.ID)
                            throw new InvalidOperationException("An existing project account has a wrong project id");

                        if (Convert.ToInt64(bProjectAccount.Properties["ProjectAccount_Account_ID"].Value) != Convert.ToInt64(account.AccountID))
                            throw new InvalidOperationException("An existing project account has a wrong account id");

                        // The stored type is compared through the cached short text of its
                        // dimension item with the role type code, ignoring case; a stored type
                        // whose short text is "ab" matches code "AB".
                        if (String.Compare(m_Portal.Cache.GetItemTextShort(Convert.ToInt64(bProjectAccount.Properties["ProjectAccount_Type_Dimension_ID"].Value)), account.AccountTypeCode, true) != 0)
                            throw new InvalidOperationException("An existing project account has a wrong type code");

                        // An existing contact must equal the relation's contact; a missing one is
                        // filled in from the relation and saved, and when neither has a contact
                        // the item is closed unchanged.
                        if (bProjectAccount.Properties["ProjectAccount_AccountContact_ID"].Value != null)
                        {
                            if (!Object.Equals(bProjectAccount.Properties["ProjectAccount_AccountContact_ID"].Value, account.ContactID))
                                throw new InvalidOperationException("An existing project account has a wrong contact id");
                        }
                        else if (account.ContactID != null)
                        {
                            bProjectAccount.Properties["ProjectAccount_AccountContact_ID"].ManagedValue = account.ContactID;
                            bProjectAccount.SaveAndCloseToDBScript(m_DBScript);
                        }
                        else
                        {
                            // open item is selected, nothing changes
                            bProjectAccount.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    _OnError(bProjectAccount, string.Format("Error during import project accounts for project '{0}': {1}", title, ex.Message));
                }
                finally
                {
                    if (bProjectAccount != null && !bProjectAccount.IsClosed)
                        bProjectAccount.Close();
                }
            }
        }

        #endregion Additional DB objects

        #region Project importing methods

        // this method should be overridden to import project specific data
        protected virtual void ImportProjectData(BusinessItem bItem, XElement data)
        {
            // set fix InternalPartner at new import
            if (m_Company_ID != 0)
            {
                // These two ids are written through Value instead of ImportProperty and apply
                // whenever m_Company_ID is configured, for new and existing projects alike.
                bItem.Properties["Project_Company_ID"].Value = m_Company_ID;

                if (m_CompanySite_ID != 0)
                    bItem.Properties["Project_CompanySite_ID"].Value = m_CompanySite_ID;
            }

            // The XAttribute overload of ImportProperty returns when the attribute is absent, so
            // missing attributes keep the stored value; code and name use attribute values
            // directly and throw when externid or title is missing.
            ImportProperty(bItem.Properties["Project_Code"], m_ProjectCodePrefix + data.Attribute("externid").Value);
            ImportProperty(bItem.Properties["Project_Name"], data.Attribute("title").Value);
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Name"], data.Attribute("street"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Name2"], data.Attribute("wo_ext_street2"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Name3"], data.Attribute("wo_ext_street3"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_PostalCode"], data.Attribute("postcode"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_City"], data.Attribute("town"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_ParcelSurface"], data.Attribute("sitearea"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Volume"], data.Attribute("volume"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Region_Code"], data.Attribute("district_code"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Region_Name"], data.Attribute("district_name"));
            ImportProperty(bItem.Properties["Baublatt_ConstructionSite_Parcel"], data.Attribute("wo_ext_parcel_numbers"));
            // The reference number comes from a child projectattribute element, not from an
            // attribute of the project.
            ImportReferenceNo(bItem.Properties["Baublatt_ConstructionSite_ReferenceNo"], data);

            // State and building type are resolved or created by their code; a missing or empty
            // code leaves the property unchanged.
            ImportConstructionCode(bItem.Properties["Baublatt_Construction_State_Dimension_ID"], m_ConstructionCodeStateGUID, data.Attribute("planstage_code"), data.Attribute("planstage_name"));
            ImportConstructionCode(bItem.Properties["Baublatt_Construction_Type_Dimension_ID"], m_ConstructionCodeTypeGUID, data.Attribute("projecttype_code"), data.Attribute("projecttype_name"));
            // A project group not yet known is created under the main project group with code
            // BB_CPC.
            ImportProjectGroup(bItem.Properties["Project_Group_Dimension_ID"], data.Attribute("wo_ext_group_code"), data.Attribute("wo_ext_group_name"));
            // Start and end date codes are normalized when they parse as dates; any other text is
            // stored as it stands.
            ImportProjectDateCodes(bItem.Properties["Baublatt_Construction_StartDateCode"], data.Attribute("startdate"));
            ImportProjectDateCodes(bItem.Properties["Baublatt_Construction_EndDateCode"], data.Attribute("enddate"));
            // Sets the allowed or planning permission date from the plan stage; the explicit
            // wo_ext date attributes below are applied afterwards and overwrite it when present.
            ImportDateProperties(bItem.Properties["Baublatt_Construction_AllowedDate"], bItem.Properties["Baublatt_Construction_PlanningPermissionDate"], data);

            if (data.Attribute("wo_ext_project_alloweddate") != null)
                ImportProjectDateCodes(bItem.Properties["Baublatt_Construction_AllowedDate"], data.Attribute("wo_ext_project_alloweddate"));

            if (data.Attribute("wo_ext_project_planningpermissiondate") != null)
                ImportProjectDateCodes(bItem.Properties["Baublatt_Construction_PlanningPermissionDate"], data.Attribute("wo_ext_project_planningpermissiondate"));

            // The project start prefers wo_ext_project_startdate and falls back to startdate; if
            // neither yields a value, today's date is used below.
            if (data.Attribute("wo_ext_project_startdate") != null)
                ImportProjectDateCodes(bItem.Properties["Project_DateStart"], data.Attribute("wo_ext_project_startdate"));
            else
                ImportProjectDateCodes(bItem.Properties["Project_DateStart"], data.Attribute("startdate"));

            if (bItem.Properties["Project_DateStart"].Value == null)
            {
                bItem.Properties["Project_DateStart"].ManagedValue = System.DateTime.Today;
            }

            decimal dTryParse;

            // The cost range attributes take precedence over the single value attribute: when
            // either range attribute exists, value is not read at all, even if the range
            // attributes are empty.
            if (data.Attribute("wo_ext_cost_from") != null || data.Attribute("wo_ext_cost_to") != null)
            {
                // attribute wo_ext_cost_from is a million, however Baublatt states million CHF
                if (data.Attribute("wo_ext_cost_from") != null && !String.IsNullOrEmpty(data.Attribute("wo_ext_cost_from").Value))
                {
                    // Worked example: wo_ext_cost_from "2500000" parses to 2500000 and is stored
                    // as 2500000 / 1000000 = 2.5; the quotient is turned back into text with the
                    // current culture before ImportProperty sets it.
                    dTryParse = 0;

                    // Values that do not parse as invariant decimals (as the conversions write them) are
                    // skipped without an error.
                    if (decimal.TryParse(data.Attribute("wo_ext_cost_from").Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out dTryParse))
                        ImportProperty(bItem.Properties["Baublatt_Construction_CostFrom"], (dTryParse / 1000000).ToString());
                }

                // attribute wo_ext_cost_to is a million, however Baublatt states million CHF
                if (data.Attribute("wo_ext_cost_to") != null && !String.IsNullOrEmpty(data.Attribute("wo_ext_cost_to").Value))
                {
                    dTryParse = 0;

                    if (decimal.TryParse(data.Attribute("wo_ext_cost_to").Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out dTryParse))
                        ImportProperty(bItem.Properties["Baublatt_Construction_CostTo"], (dTryParse / 1000000).ToString());
                }
            }
            else
            {
                // attribute value is a million, however Baublatt states only CHF
                if (data.Attribute("value") != null && !String.IsNullOrEmpty(data.Attribute("value").Value))
                {
                    // A single value fills both ends of the range: value "750000" gives 0.75 for
                    // CostFrom, and CostTo is then copied from the CostFrom property, so it
                    // receives whatever SetProperty stored there.
                    dTryParse = 0;

                    if (decimal.TryParse(data.Attribute("value").Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out dTryParse))
                    {
                        ImportProperty(bItem.Properties["Baublatt_Construction_CostFrom"], (dTryParse / 1000000).ToString());
                        bItem.Properties["Baublatt_Construction_CostTo"].ManagedValue = bItem.Properties["Baublatt_Construction_CostFrom"].Value;
                    }
                }
            }

            ImportProperty(bItem.Properties["Baublatt_Construction_BuildingCount"], data.Attribute("structures"));
            ImportProperty(bItem.Properties["Baublatt_Construction_ApartmentCount"], data.Attribute("apartments"));
            ImportProperty(bItem.Properties["Baublatt_Construction_StoriesCount"], data.Attribute("storeys"));
            ImportProperty(bItem.Properties["Baublatt_Construction_BasementCount"], data.Attribute("storeysbellow"));
            ImportProperty(bItem.Properties["Baublatt_Construction_ParkingLotCount"], data.Attribute("parkingspaces"));
            ImportProperty(bItem.Properties["Baublatt_Construction_BGF"], data.Attribute("basearea"));
            ImportProperty(bItem.Properties["Baublatt_Construction_GGF"], data.Attribute("floorarea"));
            // The project's language comes from wo_ext_language_id, while accounts and contacts
            // use language_id.
            ImportLanguageCode(bItem.Properties["Baublatt_Construction_Language_Dimension_ID"], data.Attribute("wo_ext_language_id"));

            // Remarks are rebuilt and overwritten on every import, and the imported flag is set on
            // new and existing projects alike.
            bItem.Properties["Project_Remarks"].ManagedValue = GetProjectRemarks(data);
            bItem.Properties["Baublatt_IsImported"].ManagedValue = true;
        }

        /// <summary>
        /// Dates that DateTime.TryParse accepts under the current culture are rewritten with
        /// ToShortDateString; text that does not parse is passed through unchanged, and a missing
        /// attribute changes nothing.
        /// </summary>
        private void ImportProjectDateCodes(BusinessProperty property, XAttribute data)
        {
            DateTime bTryParse;
            if (data != null && DateTime.TryParse(data.Value, out bTryParse))
            {
                ImportProperty(property, bTryParse.ToShortDateString());
            }
            else
            {
                ImportProperty(property, data);
            }
        }

        /// <summary>
        /// Picks one target date from the plan stage codes: the current code, when it is 33 or 31,
        /// decides with planstagedate; only otherwise does the old code decide, and then
        /// oldplanstagedate is used even if empty. Nothing is written unless both planstage_code
        /// and planstagedate are non-empty; for example planstage_code 40 with a date and
        /// oldplanstage_code 31 writes oldplanstagedate into the planning permission date.
        /// </summary>
        private void ImportDateProperties(BusinessProperty allowedDate, BusinessProperty planningDate, XElement data)
        {
            string planStageCode = "";
            if (data.Attribute("planstage_code") != null)
                planStageCode = data.Attribute("planstage_code").Value;

            string oldPlanStageCode = "";
            if (data.Attribute("oldplanstage_code") != null)
                oldPlanStageCode = data.Attribute("oldplanstage_code").Value;

            string planStageDate = "";
            if (data.Attribute("planstagedate") != null)
                planStageDate = data.Attribute("planstagedate").Value;

            string oldPlanStageDate = "";
            if (data.Attribute("oldplanstagedate") != null)
                oldPlanStageDate = data.Attribute("oldplanstagedate").Value;

            if (!string.IsNullOrEmpty(planStageCode) && !string.IsNullOrEmpty(planStageDate))
            {
                // planing permission = 31
                // allowance = 33

                if (planStageCode == "33")
                {
                    ImportProperty(allowedDate, planStageDate);
                }
                else if (planStageCode == "31")
                {
                    ImportProperty(planningDate, planStageDate);
                }
                else if (oldPlanStageCode == "33")
                {
                    ImportProperty(allowedDate, oldPlanStageDate);
                }
                else if (oldPlanStageCode == "31")
                {
                    ImportProperty(planningDate, oldPlanStageDate);
                }
            }
        }

        /// <summary>
        /// Takes the value of the first projectattribute descendant whose attributetype_code is
        /// "1". If an element lacks attributetype_code, the exception propagates after the finally
        /// block with nothing imported; when nothing matches, the property is left unchanged.
        /// </summary>
        private void ImportReferenceNo(BusinessProperty property, XElement data)
        {
            string No = "";
            try
            {
                IEnumerable<XElement> xAttributes = data.Descendants("projectattribute").Where(att => att.Attribute("attributetype_code").Value == "1");

                if (xAttributes.Count() > 0)
                    No = xAttributes.First().Attribute("value").Value;
            }
            finally
            {
                if (!String.IsNullOrEmpty(No))
                    ImportProperty(property, No);
            }
        }

        /// <summary>
        /// Sets the property to a database id for a code that already exists, or to a ResolveID for
        /// one that is created in, or pending from, the current script.
        /// </summary>
        private void ImportConstructionCode(BusinessProperty property, string codeGUID, string code, string caption, Func<object> resolveParentDimensionId = null)
        {
            object codeId = GetOrCreateConstructionCode(codeGUID, code, caption, resolveParentDimensionId);
            property.ManagedValue = codeId;
        }

        /// <summary>
        /// Looks the code up by the pair code and business object id of codeGUID. An unknown code
        /// is created in the script and registered with id 0 and its new GUID as third key, so a
        /// later project in the same script gets the same pending ResolveID instead of a duplicate.
        /// A known code returns its database id, or a ResolveID rebuilt from the entry when it was
        /// registered with id 0.
        /// </summary>
        protected object GetOrCreateConstructionCode(string codeGUID, string code, string caption, Func<object> resolveParentDimensionId)
        {
            var boId = m_Portal.GetItemIDbyGUID(codeGUID);
            List<string> ids = new List<string> { code, boId.ToString() };
            ItemUniqueId codeId = m_CodeResolver.ResolveID(ids.ToArray());

            if (codeId == null)
            {
                // insert a new code
                string newItemGuid = CreateConstructionCode(codeGUID, code, caption, resolveParentDimensionId);
                ids.Add(newItemGuid);
                m_CodeResolver.RegisterItem(0, ids.ToArray());

                return new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(0, boId, newItemGuid), true);
            }
            else
            {
                // the code already exists
                if (codeId.Id != 0)
                    return codeId.Id;

                return new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(codeId.Id, codeId.Boid, codeId.Guid), true);
            }
        }

        /// <summary>
        /// A missing or empty code leaves the property untouched; a missing caption creates the
        /// code with an empty caption.
        /// </summary>
        protected void ImportConstructionCode(BusinessProperty property, string codeGUID, XAttribute xCode, XAttribute xCaption, Func<object> resolveParentDimensionId = null)
        {
            string code = "", caption = "";
            if (xCode != null)
                code = xCode.Value;

            if (xCaption != null)
                caption = xCaption.Value;

            if (String.IsNullOrEmpty(code))
                return;

            ImportConstructionCode(property, codeGUID, code, caption, resolveParentDimensionId);
        }

        /// <summary>
        /// Queues a new code dimension with its code and a caption in the column resolved from
        /// m_LanguageCode. The parent resolver is called only here, so a parent is looked up or
        /// created only when a child is actually new. The GUID is returned so callers can refer to
        /// the item before it has a database id.
        /// </summary>
        private string CreateConstructionCode(string codeGUID, string code, string caption, Func<object> resolveParentDimensionId)
        {
            // insert a new code
            BusinessItem bItem = m_Portal.CreateItem(codeGUID);
            bItem.Properties["Dimension_Code"].ManagedValue = code;
            bItem.Properties["Caption_Caption" + m_LanguageCodeResolver.ResolveSystemLanguageCode(m_LanguageCode)].ManagedValue = caption;

            if (resolveParentDimensionId != null)
                bItem.Properties["Dimension_Parent_Dimension_ID"].ManagedValue = resolveParentDimensionId();

            bItem.SaveAndCloseToDBScript(m_DBScript);

            return bItem.GUID;
        }

        /// <summary>
        /// The parent lambda resolves or creates the main project group with code BB_CPC through
        /// GetOrCreateConstructionCode, so once it is registered, later groups reuse the same
        /// entry.
        /// </summary>
        private void ImportProjectGroup(BusinessProperty property, XAttribute xCode, XAttribute xCaption)
        {
            ImportConstructionCode(property, Constants.Projects.Objects.ProjectGroup.Guid, xCode, xCaption,
                () =>
                {
                    // GUID: Project code for all his Construction project
                    return GetOrCreateConstructionCode(Constants.Projects.Objects.ProjectMainGroup.Guid, MainProjectGroupCode, MainProjectGroupName, null);
                });
        }

        /// <summary>
        /// Maps the external id with throwOnError false, so an unmappable id falls back to "D" with
        /// an action message; the property is set only when the language resolver finds the
        /// resulting code.
        /// </summary>
        protected virtual void ImportLanguageCode(BusinessProperty property, XAttribute att)
        {
            if (att != null)
            {
                var languageCode = ExternalLanguageIdToPrimeLanguageCode(att.Value, false);

                ItemUniqueId languageId = m_LanguageCodeResolver.ResolveID(new[] { languageCode });
                if (languageId != null)
                    property.ManagedValue = languageId.Id;
            }
        }
        /// <summary>
        /// Tries three lookups in turn: the code against Dimension_Code, then the name against the
        /// caption in the current language, then a query matching the name against caption columns
        /// 01 to 05. The first non-zero id wins; if all three fail, the property keeps its value.
        /// </summary>
        protected virtual void ImportCountryCode(BusinessProperty property, XAttribute attCode, XAttribute attName)
        {
            long countryId = 0;
            if (attCode != null)
            {
                string code = attCode.Value;
                if (!String.IsNullOrEmpty(code))
                {
                    countryId = m_Portal.Cache.get_LookupItemID(Nortavex.Business.Constants.Common.Objects.Country.Guid, code, "[{Dimension_Code}]");
                }
            }
            if (countryId == 0 && attName != null)
            {
                string name = attName.Value;
                if (!String.IsNullOrEmpty(name))
                {
                    countryId = m_Portal.Cache.get_LookupItemID(Nortavex.Business.Constants.Common.Objects.Country.Guid, name, "[{Caption_Caption[{CurrentLanguage}]}]");
                    if (countryId == 0)
                    {
                        var query = "SELECT TOP 1 Caption_ID FROM terpCaptions WHERE Caption_BOID = " + m_Portal.GetItemIDbyGUID(Nortavex.Business.Constants.Common.Objects.Country.Guid) + " AND " +
                                    BW2GlobalModule.CDBStr(name) + " IN (Caption_Caption01, Caption_Caption02, Caption_Caption03, Caption_Caption04, Caption_Caption05)";
                        Table table = m_Portal.GetTableNoCacheUpdate(query);
                        if (table.RowCount > 0)
                        {
                            countryId = Convert.ToInt64(table.GetValue(0, 0));
                        }
                    }
                }
            }
            if (countryId != 0)
                property.ManagedValue = countryId;
        }
        /// <summary>
        /// Splits a combined street value into street and house number with
        /// StreetAndHouseNameParser; absent or empty input leaves both properties unchanged. Unlike
        /// ImportProperty, both parts are assigned to Value directly.
        /// </summary>
        protected virtual void ImportStreetAndHouseNumber(BusinessProperty streetProperty, BusinessProperty houseNumberProperty, XAttribute att)
        {
            if (att == null)
                return;

            if (String.IsNullOrEmpty(att.Value))
                return;

            var (street, house) = StreetAndHouseNameParser.SplitHouseNumber(att.Value);

            streetProperty.Value = street;
            houseNumberProperty.Value = house;
        }

        /// <summary>
        /// Routes through the base SetProperty with the property's info, so conversion follows the
        /// base class; an absent attribute leaves the property unchanged, while an empty attribute
        /// is still passed on.
        /// </summary>
        protected virtual void ImportProperty(BusinessProperty property, XAttribute att)
        {
            if (att == null)
                return;

            SetProperty(property.BusinessItem, property.BusinessItem.BusinessObject.PropertyInfos[property.Name], att.Value);
        }

        /// <summary>
        /// Collects postal codes, either of the companies whose role type equals the configured
        /// code or, without a configured code, of the project itself, and returns the distinct
        /// second items of relations whose first item is a lookup with one of these keys. A query
        /// error is reported and leaves the list empty. An empty list is replaced by the default
        /// execution person when one is set; with no matching relation and Default_Personnel_ID 12
        /// the result is [12].
        /// </summary>
        protected virtual List<long> GetResponsibleEmployees(XElement project)
        {
            List<string> zips = new List<string>();

            if (!String.IsNullOrEmpty(m_PersonnelRoletype_Code))
            {
                IEnumerable<XElement> companies = project.Descendants("companyrole")
                    .Where(companyRoles => companyRoles.Attribute("roletype_code").Value == m_PersonnelRoletype_Code && companyRoles.Element("company") != null)
                    .Select(companyRoles => companyRoles.Element("company"));

                foreach (XElement company in companies)
                {
                    if (company.Attribute("postcode") != null)
                    {
                        string zip = company.Attribute("postcode").Value;
                        if (!String.IsNullOrEmpty(zip))
                            zips.Add(zip);
                    }
                }
            }
            else
            {
                // Alternatively, we could use the postal code of the Baublatt project
                if (project.Attribute("postcode") != null)
                {
                    string zip = project.Attribute("postcode").Value;
                    if (!String.IsNullOrEmpty(zip))
                        zips.Add(zip);
                }
            }

            List<long> result = new List<long>();
            if (zips.Count > 0)
            {
                try
                {
                    // Each postcode is quoted with CDBStr and the results are joined with commas
                    // into the IN list of the lookup subquery.
                    string query = "SELECT DISTINCT ItemRelation_Second_Item_ID FROM terpItemsRelations " +
                     "WHERE ItemRelation_First_Item_ID IN (SELECT Lookup_ID FROM terpLookups WHERE Lookup_Key IN (" + String.Join(",", zips.Select(s => BW2GlobalModule.CDBStr(s)).ToArray()) + ")) " +
                     "AND ItemRelation_BOID=" + m_Portal.GetItemIDbyGUID("b987331f-e77a-468c-b428-b98bdf944152").ToString();

                    Table t = m_Portal.GetTableNoCacheUpdate(query);
                    for (int i = 0; i < t.RowCount; i++)
                    {
                        result.Add(Convert.ToInt64(t.GetValue(i, 0)));
                    }
                }
                catch (Exception ex)
                {
                    string projectTitle = "";
                    if (project.Attribute("title") != null)
                        projectTitle = project.Attribute("title").Value;

                    _OnError(project, String.Format("Unable assign postal code for Construction project [{0}]: {1}", projectTitle, ex.Message));
                }
            }

            if ((result.Count == 0) && (m_Default_Execution_Personnel_ID != 0))
                result.Add(m_Default_Execution_Personnel_ID);

            return result;
        }

        /// <summary>
        /// Adds the team from m_TeamID, then each non-zero employee, as manager members of the
        /// project. Each insert is wrapped in AddIf(DBCondition.Empty, query), so it runs only when
        /// the script finds no member row for the same project and person; the project id in that
        /// query is the resolver string, which also covers a project created earlier in the same
        /// script.
        /// </summary>
        protected virtual void AssignEmployees(ResolveID projectID, IEnumerable<long> employeeIds)
        {
            // prevent duplications
            string sql = "SELECT ProjectPersonnel_ID FROM terpProjectsPersonnels WHERE ProjectPersonnel_BOID = " +
                Constants.Projects.Objects.ProjectMember.Id +
                " AND ProjectPersonnel_Project_ID = {0} AND ProjectPersonnel_Personnel_ID = {1}";

            {
                // The team is added before the employees and for every new project; m_TeamID was
                // set by CheckBaublattTeam.
                BusinessItem bItem = m_Portal.CreateItem(Constants.Projects.Objects.ProjectMember.Guid);
                bItem.Properties["ProjectPersonnel_Project_ID"].ManagedValue = projectID;
                bItem.Properties["ProjectPersonnel_Personnel_ID"].ManagedValue = m_TeamID;
                bItem.Properties["ProjectPersonnel_IsManager"].ManagedValue = true;

                m_DBScript.AddIf(DBCondition.Empty, string.Format(sql, projectID.ResolverString(m_DBScript), m_TeamID));

                bItem.SaveAndCloseToDBScript(m_DBScript);

                m_DBScript.AddEndIf();
            }

            foreach (long empId in employeeIds)
            {
                // Zero ids are skipped.
                if (empId == 0)
                    continue;

                BusinessItem bItem = m_Portal.CreateItem(Constants.Projects.Objects.ProjectMember.Guid);
                bItem.Properties["ProjectPersonnel_Project_ID"].ManagedValue = projectID;
                bItem.Properties["ProjectPersonnel_Personnel_ID"].ManagedValue = empId;
                bItem.Properties["ProjectPersonnel_IsManager"].ManagedValue = true;

                m_DBScript.AddIf(DBCondition.Empty, string.Format(sql, projectID.ResolverString(m_DBScript), empId));

                bItem.SaveAndCloseToDBScript(m_DBScript);

                m_DBScript.AddEndIf();
            }
        }

        /// <summary>
        /// Builds the remarks from five project attributes and then the content of each
        /// projecttext, every non-empty value on its own line; valuedescr "A" and one projecttext
        /// with content "B" give "A" and "B", each followed by a line break.
        /// </summary>
        protected virtual string GetProjectRemarks(XElement project)
        {
            StringBuilder remarks = new StringBuilder();

            AddRemark(remarks, project.Attribute("valuedescr"));
            AddRemark(remarks, project.Attribute("startdescr"));
            AddRemark(remarks, project.Attribute("enddescr"));
            AddRemark(remarks, project.Attribute("researcher"));
            AddRemark(remarks, project.Attribute("rooftype_name"));

            foreach (var projectTextElement in project.Descendants("projecttext"))
            {
                AddRemark(remarks, projectTextElement.Attribute("content"));
            }

            return remarks.ToString();
        }

        protected void AddRemark(StringBuilder remarks, XAttribute xRemark)
        {
            if (xRemark == null)
                return;

            string remark = xRemark.Value;

            if (string.IsNullOrEmpty(remark))
                return;

            remarks.AppendLine(remark);
        }

        /// <summary>
        /// Errors are reported but not rethrown, so a failure while creating identifiers does not
        /// fail the project.
        /// </summary>
        protected virtual void ImportIdentifiers(Nortavex.ObjectModel.ItemUniqueId projectUniqueId, XElement project)
        {
            try
            {
                // Distinct removes duplicates according to IdentifierInfo's equality.
                var identifiers = ParseIdentifiers(project).Distinct();
                IdentifierService.CreateLinksAndIdentifiers(projectUniqueId, identifiers, m_DBScript);
            }
            catch (Exception ex)
            {
                _OnError(project, $"Cannot create project identifiers: {ex.Message}");
            }
        }

        /// <summary>
        /// Project details go under the GA parent group; categories and crafts both go under the
        /// CRB group.
        /// </summary>
        protected virtual IEnumerable<IdentifierInfo> ParseIdentifiers(XElement project)
        {
            var detailIdentifiers = ParseIdentifiers(project.Descendants("projectdetail"), "detailtype_code", "detailtype_name", m_GAIdentifierID);
            var categoryIdentifiers = ParseIdentifiers(project.Descendants("projectcategory"), "category_code", "category_name", m_CRBIdentifierID);
            var craftIdentifiers = ParseIdentifiers(project.Descendants("projectcraft"), "craft_code", "craft_name", m_CRBIdentifierID);

            return detailIdentifiers.Union(categoryIdentifiers).Union(craftIdentifiers);
        }

        /// <summary>
        /// Yields one identifier per element whose trimmed code and caption are both non-empty; an
        /// element missing either attribute is skipped.
        /// </summary>
        protected IEnumerable<IdentifierInfo> ParseIdentifiers(IEnumerable<XElement> elements, string codeAttributeName, string captionAttributeName, long parentIdentifierId)
        {
            if (elements == null)
                yield break;

            foreach (var detailElement in elements)
            {
                string code = detailElement.Attribute(codeAttributeName)?.Value.Trim();
                string caption = detailElement.Attribute(captionAttributeName)?.Value.Trim();
                if (!String.IsNullOrEmpty(code) && !String.IsNullOrEmpty(caption))
                {
                    yield return new IdentifierInfo { Code = code, Caption = caption, ParentIdentifierId = parentIdentifierId };
                }
            }
        }

        #endregion Project importing methods

        #region Account and contact importing methods

        /// <summary>
        /// Pairs each companyrole with its company child and keeps only companies with a non-empty
        /// id. The street is split into street name and house number, and the role type code and
        /// name come from the companyrole, not from the company. The query is lazy and runs when
        /// the caller enumerates it.
        /// </summary>
        protected virtual IEnumerable<ConstructionProjectPartnerAccount> ParseAccounts(XElement project)
        {
            var title = project.Attribute("title")?.Value ?? String.Empty;
            return project.Descendants("companyrole")
                .ToDictionary(x => x, x => x.Element("company"))
                .Where(x => !String.IsNullOrEmpty(x.Value.Attribute("id")?.Value))
                .Select(x =>
                {
                    var street = x.Value.Attribute("street")?.Value ?? String.Empty;
                    var (streetName, houseNumber) = String.IsNullOrEmpty(street) ? (String.Empty, String.Empty) : StreetAndHouseNameParser.SplitHouseNumber(street);

                    return new ConstructionProjectPartnerAccount
                    {
                        ExternalKey = x.Value.Attribute("id").Value,
                        ProjectTitle = title,
                        Lastname = x.Value.Attribute("name1")?.Value ?? String.Empty,
                        AddressLine = x.Value.Attribute("name2")?.Value ?? String.Empty,
                        PostalCode = x.Value.Attribute("postcode")?.Value ?? String.Empty,
                        Street = streetName,
                        HouseNumber = houseNumber,
                        City = x.Value.Attribute("town")?.Value ?? String.Empty,
                        Phone = x.Value.Attribute("phone")?.Value ?? String.Empty,
                        PartnerTypeCode = x.Key.Attribute("roletype_code")?.Value ?? String.Empty,
                        PartnerTypeName = x.Key.Attribute("roletype_name")?.Value ?? String.Empty,
                        XAccount = x.Value,
                    };
                });
        }

        /// <summary>
        /// Resolves each partner account by external key, optionally asks the wizard about unknown
        /// ones, then creates a new account, updates an existing one or leaves it untouched, and
        /// registers the project relation for it. The returned dictionary maps external keys to
        /// account ids for ImportContacts; accounts still pending from earlier in this run (id 0)
        /// are not added, so their contacts are not imported for this project. Errors are reported
        /// per account and the loop continues.
        /// </summary>
        public Dictionary<string, ItemUniqueId> ImportAccounts(BusinessItem bItem, IEnumerable<ConstructionProjectPartnerAccount> accounts, VerificationWizard wizard)
        {
            ItemUniqueId accountId = null;
            BusinessItem bAccount = null;
            bool isNewItem = false;
            Dictionary<string, ItemUniqueId> result = new Dictionary<string, ItemUniqueId>();

            //AccountImporter
            m_ProjectAccountResolver.Initialize(bItem.ID);

            foreach (ConstructionProjectPartnerAccount account in accounts)
            {
                // pass to wizard if verification has been chosen
                accountId = m_AccountResolver.ResolveID(account.ExternalKey);
                // The wizard is asked only when the key is unknown; a non-empty answer is written
                // to the account mapping table and then used as if the resolver had found it.
                if (m_AccountInteractiveCheck && accountId == null)
                {
                    VerificationAccountModel model = new VerificationAccountModel
                    {
                        Title = account.ProjectTitle,
                        Lastname = account.Lastname,
                        AddressLine = account.AddressLine,
                        PostalCode = account.PostalCode,
                        Street = account.Street,
                        HouseNumber = account.HouseNumber,
                        City = account.City,
                        Phone = account.Phone,
                    };

                    Nortavex.ObjectModel.ItemUniqueId verifiedAccountId = wizard.VerifyAccount(model);
                    if (!verifiedAccountId.IsEmpty)
                    {
                        accountId = new ItemUniqueId(verifiedAccountId.Id, verifiedAccountId.Boid, verifiedAccountId.Guid);
                        CreateAccountMapping(account.ExternalKey, verifiedAccountId);
                    }
                }

                try
                {
                    if (accountId == null)
                    {
                        bAccount = m_Portal.CreateItem(Constants.Accounts.Objects.Account.Guid);
                        isNewItem = true;
                    }
                    else if (accountId.Id != 0 && !accountId.Changed && m_AccountImportOption == ImportOption.OverrideExistingData)
                    {
                        // Existing accounts are opened for update only with OverrideExistingData
                        // and when the resolved entry is not marked Changed.
                        bAccount = m_Portal.OpenItem(accountId.Id);
                        isNewItem = false;
                    }
                    else
                    {
                        // Any other case (pending id from this run, changed item, or IgnoreExistingData)
                        // leaves the account untouched and only records its relations below.
                        bAccount = null;
                    }

                    if (bAccount == null)
                    {                     

                        //query what type stands in the existing account

                        // select import field -> delivery, billing, payer, 
                        if (accountId.Id != 0)
                        {

                            // An external key already in the result must map to the same id; a
                            // different one throws and is reported for this account.
                            if (!result.ContainsKey(account.ExternalKey)) { 
                                result.Add(account.ExternalKey, accountId); 
                            }else if (!accountId.Equals(result[account.ExternalKey]))
                            {
                                throw new InvalidOperationException($"Account with external key [{account.ExternalKey}] has alredy been added with a different id [{accountId.ToString()}] / [{result[account.ExternalKey].ToString()}]");
                            }
    

                            // check if proj account exists
                            if (m_ProjectAccountResolver.ResolveID(accountId.Id.ToString(), account.ExternalKey, account.PartnerTypeCode) == null)
                            {
                                // The relation is registered once per account id, external key and
                                // partner type code; the last value is empty here, while for new
                                // accounts it carries the account's GUID.
                                m_ProjectAccountResolver.RegisterItem(0, accountId.Id.ToString(), account.ExternalKey, account.PartnerTypeCode, account.PartnerTypeName, "");
                            }

                            // Refreshes the account resolver with the current address data under
                            // the same external key.
                            m_AccountResolver.RegisterItem(0, account.ExternalKey, account.Lastname,  account.Street, account.HouseNumber, account.PostalCode,account.City,account.Phone);


                        }
                        else if (m_ProjectAccountResolver.ResolveID("0", account.ExternalKey, account.PartnerTypeCode) == null)
                        {
                            // account has been created during the same import

                            m_ProjectAccountResolver.RegisterItem(0, "0", account.ExternalKey, account.PartnerTypeCode, account.PartnerTypeName, "");
                        }
                    }
                    else
                    {
                        // import account properties
                        ImportAccount(bAccount, account.XAccount);
                        // Queued and closed before its ID and GUID are read for the result entry,
                        // the relation and the mapping row.
                        bAccount.SaveAndCloseToDBScript(m_DBScript);

                        // fill the result dictionary
                        if (!string.IsNullOrEmpty(account.ExternalKey) && !result.ContainsKey(account.ExternalKey))
                        {
                            result.Add(account.ExternalKey, new ItemUniqueId(bAccount.ID, Constants.Accounts.Objects.Account.Id, bAccount.GUID));
                        }

                        // check if proj account exists
                        if (isNewItem)
                        {
                            // New accounts are registered with account id "0" and their GUID so
                            // the relation can be tied to the account queued in the script.
                            if (m_ProjectAccountResolver.ResolveID("0", account.ExternalKey, account.PartnerTypeCode) == null)
                            {
                                m_ProjectAccountResolver.RegisterItem(0, "0", account.ExternalKey, account.PartnerTypeCode, account.PartnerTypeName, bAccount.GUID);
                            }
                        }
                        else if (m_ProjectAccountResolver.ResolveID(bAccount.ID.ToString(), account.ExternalKey, account.PartnerTypeCode) == null)
                        {
                            m_ProjectAccountResolver.RegisterItem(0, bAccount.ID.ToString(), account.ExternalKey, account.PartnerTypeCode, account.PartnerTypeName, "");
                        }

                        // Only new accounts get a mapping row here; accounts confirmed by the
                        // wizard got theirs when they were verified.
                        if (!string.IsNullOrEmpty(account.ExternalKey) && isNewItem == true)
                            CreateAccountMapping(account.ExternalKey, bAccount.UniqueId);

                        List<string> lKeys = new List<string> { account.ExternalKey, account.Lastname, account.Street, account.HouseNumber, account.PostalCode, account.City, account.Phone };
                        m_AccountResolver.RegisterItem(0, lKeys.ToArray());

                        // assign contact identifiers
                        AssignAccountIdentifiers(bAccount, account.PartnerTypeCode);
                    }
                }
                catch (Exception ex)
                {
                    _OnError(account, "Error during import account '" + account.Lastname + "' for project '" + account.ProjectTitle + "': " + ex.Message);
                }
                finally
                {
                    if (bAccount != null && !bAccount.IsClosed)
                        bAccount.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Links the account to each configured identifier whose partner type code equals the role
        /// type code, compared case-sensitively; an empty code links nothing.
        /// </summary>
        private void AssignAccountIdentifiers(BusinessItem bAccount, string code)
        {
            if (String.IsNullOrEmpty(code))
                return;

            foreach (var item in m_PartnerTypeIdentifiers)
            {
                if (code == item.PartnerTypeCode)
                    IdentifierService.CreateLink(bAccount.UniqueId, item.IdentifierId, m_DBScript);
            }
        }

        /// <summary>
        /// Follows the pattern of GetOrCreateConstructionCode, keyed with ProjectPartnerType.Id: an
        /// existing type returns its id, a pending one a ResolveID, and an unknown one is created
        /// and registered with its GUID so later entries reuse it.
        /// </summary>
        private object ImportPartnerType(string code, string caption)
        {
            List<String> items = new List<string>();
            items.Add(code);
            items.Add(Constants.Projects.Objects.ProjectPartnerType.Id.ToString());

            ItemUniqueId itemId = m_CodeResolver.ResolveID(items.ToArray());
            if (itemId != null)
            {
                if (itemId.Id != 0)
                {
                    return itemId.Id;
                }
                else
                {
                    return new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(itemId.Id, itemId.Boid, itemId.Guid), true);
                }
            }

            string ItemGuid = CreatePartnerType(code, caption);

            items.Add(ItemGuid);
            m_CodeResolver.RegisterItem(new ItemUniqueId(0, Constants.Projects.Objects.ProjectPartnerType.Id, ItemGuid), items.ToArray());
            return new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(ItemGuid), true);
        }

        /// <summary>
        /// Queues a partner type dimension with code and caption, without a parent, and returns its
        /// GUID.
        /// </summary>
        private string CreatePartnerType(string code, string caption)
        {
            BusinessItem bItem = m_Portal.CreateItem(Constants.Projects.Objects.ProjectPartnerType.Guid);
            bItem.Properties["Dimension_Code"].ManagedValue = code;
            bItem.Properties["Caption_Caption" + m_LanguageCodeResolver.ResolveSystemLanguageCode(m_LanguageCode)].ManagedValue = caption;
            bItem.SaveAndCloseToDBScript(m_DBScript);

            return bItem.GUID;
        }

        // this method should be overridden to import account data
        protected virtual void ImportAccount(BusinessItem bItem, XElement data)
        {
            // Maps company attributes onto account properties; absent attributes keep the stored
            // values.
            ImportProperty(bItem.Properties["Account_LastName"], data.Attribute("name1"));
            ImportProperty(bItem.Properties["Account_AddressLine1"], data.Attribute("name2"));
            ImportProperty(bItem.Properties["Account_FirstName"], data.Attribute("firstname"));
           
            ImportStreetAndHouseNumber(bItem.Properties["Account_Street"], bItem.Properties["Account_HouseNumber"], data.Attribute("street"));
            ImportProperty(bItem.Properties["Account_POBox"], data.Attribute("pobox"));
            ImportCountryCode(bItem.Properties["Account_Country_Dimension_ID"], data.Attribute("country_code"), data.Attribute("country_name"));
            ImportProperty(bItem.Properties["Account_PostalCode"], data.Attribute("postcode"));
            ImportProperty(bItem.Properties["Account_City"], data.Attribute("town"));
            ImportLanguageCode(bItem.Properties["Account_Language_Dimension_ID"], data.Attribute("language_id"));
            ImportProperty(bItem.Properties["Account_State"], data.Attribute("province_name"));
            ImportProperty(bItem.Properties["Account_Phone1"], data.Attribute("phone"));
            ImportProperty(bItem.Properties["Account_Fax1"], data.Attribute("fax"));
            ImportProperty(bItem.Properties["Account_Mobile1"], data.Attribute("mobilephone"));
            ImportProperty(bItem.Properties["Account_Email1"], data.Attribute("email"));
            ImportProperty(bItem.Properties["Account_Website1"], data.Attribute("website"));

            // The configured first contact dimension is written on every import, for new and
            // existing accounts alike.
            if (m_Default_FirstContact_ID != 0)
                bItem.Properties["Account_FirstContact_Dimension_ID"].ManagedValue = m_Default_FirstContact_ID;
        }

        private void CreateAccountMapping(string externalId, Nortavex.ObjectModel.ItemUniqueId itemId)
        {
            string accountId = null;
            if (itemId.Id != 0)
            {
                accountId = itemId.Id.ToString();
            }
            else
            {

                accountId = new ResolveID(itemId, true).ResolverString(m_DBScript);
            }

            m_DBScript.AddSQL(String.Format(@"INSERT INTO terpConstructionProjectAccountImport
(ConstructionProjectAccountImport_ExternalKey, ConstructionProjectAccountImport_Source, ConstructionProjectAccountImport_Account_ID)
VALUES (@1, {0}, {1})", m_FormatType, accountId), externalId);
        }

        /// <summary>
        /// For each contactrole, finds the company's account in accountIDs, looks the contact up
        /// through a per-account resolver, optionally verifies unknown contacts with the wizard,
        /// and then creates, updates or only relates the contact. Roles without a company_id or
        /// contact id, or whose company is not in accountIDs, are skipped. A contact error is
        /// reported and rethrown, which ends this method and fails the whole project.
        /// </summary>
        public void ImportContacts(XElement project, Dictionary<string, ItemUniqueId> accountIDs, VerificationWizard wizard)
        {
            // import people mentioned in account role lists
            foreach (XElement partner in project.Descendants("contactrole"))
            {
                XElement person = partner.Element("contact");
                string sAccountID = partner.Attribute("company_id") != null ? partner.Attribute("company_id").Value : null;
                string sContactID = person.Attribute("id") != null ? person.Attribute("id").Value : null;

                if (!String.IsNullOrEmpty(sAccountID) && !String.IsNullOrEmpty(sContactID))
                {
                    ItemUniqueId bAccount = accountIDs.ContainsKey(sAccountID) ? accountIDs[sAccountID] : null;
                    if (bAccount != null)
                    {
                        string roletype_code = string.Empty;
                        string companyRoleId = partner.Attribute("companyrole_id") != null ? partner.Attribute("companyrole_id").Value : null;
                        // The role type is read from the sibling companyrole whose id equals
                        // companyrole_id; without a match it stays empty.
                        if (!String.IsNullOrEmpty(companyRoleId))
                        {
                            // find the companyrole element referenced by companyrole_id
                            XElement companyElement = partner.Parent.Elements("companyrole")
                                .Where(e => e.Attribute("id") != null && e.Attribute("id").Value == companyRoleId)
                                .FirstOrDefault();

                            if (companyElement != null && companyElement.Attribute("roletype_code") != null)
                                roletype_code = companyElement.Attribute("roletype_code").Value;
                        }

                        ConstructionProjectContactResolver contactResolver = null;
                        // Resolvers are keyed by the account's ItemUniqueId and created once per
                        // account for the whole import.
                        if (m_ContactResolvers.ContainsKey(bAccount))
                        {
                            contactResolver = m_ContactResolvers[bAccount];
                        }
                        else
                        {
                            // create a new contact resolver
                            contactResolver = new ConstructionProjectContactResolver(m_Portal, "AccountContact_ID", new string[] { "AccountContact_LastName", "AccountContact_FirstName" }, m_ContactRelationsGUID, m_FormatType);
                            contactResolver.SetAccountID(bAccount.Id);
                            contactResolver.Initialize();

                            m_ContactResolvers.Add(bAccount, contactResolver);
                        }

                        string title = "";
                        if (project.Attribute("title") != null)
                            title = project.Attribute("title").Value;

                        string lastname = "";
                        if (person.Attribute("lastname") != null)
                            lastname = person.Attribute("lastname").Value;

                        string firstname = "";
                        if (person.Attribute("firstname") != null)
                            firstname = person.Attribute("firstname").Value;

                        BusinessItem bContact = null;

                        bool isNewItem = false;
                        try
                        {
                            ItemUniqueId sContact = contactResolver.ResolveID(sContactID);

                            // pass to wizard if verification has been chosen and account actually exists
                            if (sContact == null && m_ContactInteractiveCheck && bAccount.Id != 0)
                            {
                                // The wizard is used only for accounts that already have a
                                // database id; contacts of accounts created in this run are
                                // created without asking.
                                VerificationContactModel model = new VerificationContactModel
                                {
                                    Title = title,
                                    LastName = lastname,
                                    FirstName = firstname,
                                    AccountId = bAccount.Id
                                };

                                Nortavex.ObjectModel.ItemUniqueId result = wizard.VerifyContact(model);
                                if (!result.IsEmpty)
                                {
                                    sContact = new ItemUniqueId(result.Id, result.Boid, result.Guid);
                                    CreateContactMapping(sContactID, result);
                                    contactResolver.RegisterItem(sContact, sContactID, bAccount.Id.ToString(), lastname, firstname);
                                }
                            }

                            if (sContact == null)
                            {
                                // new contact
                                bContact = m_Portal.CreateItem(Constants.Accounts.Objects.Contact.Guid);
                                isNewItem = true;
                            }
                            else if (sContact.Id != 0 && sContact.Changed == false && m_ContactImportOption == ImportOption.OverrideExistingData)
                            {
                                // import to an existing item
                                bContact = m_Portal.OpenItem(sContact.Id);
                                // An existing contact tied to a different account aborts with an
                                // exception; a contact without an account is taken over.
                                long accountId = Convert.ToInt64(bContact.Properties["AccountContact_Account_ID"].Value);
                                if (accountId != 0 && accountId != bAccount.Id)
                                {
                                    throw new Exception(String.Format("Contact '{0}' for project '{1}' already exists and assigned to another address", lastname, title));
                                }

                                isNewItem = false;
                            }
                            else
                            {
                                // Contacts that are pending, marked changed or not to be
                                // overwritten are only related to the project.
                                bContact = null;

                                // assign contact in the project-contact relation table
                                m_ProjectAccountResolver.RegisterContact(bAccount.Id, sAccountID, roletype_code, sContact.Id, sContact.Guid);
                            }

                            if (bContact != null)
                            {
                                ImportContact(bContact, person, bAccount);
                                // Saved without closing, so its ID and GUID can be read for the
                                // relation, the mapping and the resolver before it is closed
                                // below.
                                bContact.SaveToDBScript(m_DBScript);

                                // assign contact in the project-contact relation table
                                m_ProjectAccountResolver.RegisterContact(bAccount.Id, sAccountID, roletype_code, bContact.ID, bContact.GUID);

                                // Only new contacts get a mapping row here; contacts confirmed by
                                // the wizard got theirs when they were verified.
                                if (!String.IsNullOrEmpty(sContactID) && isNewItem == true)
                                    CreateContactMapping(sContactID, bContact.UniqueId);

                                contactResolver.RegisterItem(new ItemUniqueId(bContact.ID, bContact.BusinessObject.ID, bContact.GUID), sContactID, bAccount.Id.ToString(), lastname, firstname);

                                // save anyway!
                                bContact.CloseToDBScript(m_DBScript);
                            }
                        }
                        catch (Exception ex)
                        {
                            _OnError(person, string.Format("Error during import contact '{0}' for project '{1}': {2}", lastname, title, ex.Message));
                            throw ex;
                        }
                        finally
                        {
                            if (bContact != null && !bContact.IsClosed)
                                bContact.Close();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same as CreateAccountMapping, writing into the contact mapping table.
        /// </summary>
        private void CreateContactMapping(string externalId, Nortavex.ObjectModel.ItemUniqueId itemId)
        {
            string contactId = null;
            if (itemId.Id != 0)
            {
                contactId = itemId.Id.ToString();
            }
            else
            {

                contactId = new ResolveID(itemId, true).ResolverString(m_DBScript);
            }

            m_DBScript.AddSQL(String.Format(@"INSERT INTO terpConstructionProjectContactImport
(ConstructionProjectContactImport_ExternalKey, ConstructionProjectContactImport_Source, ConstructionProjectContactImport_AccountContact_ID)
VALUES (@1, {0}, {1})", m_FormatType, contactId), externalId);
        }

        // this method should be overridden to import contact data
        protected virtual void ImportContact(BusinessItem bItem, XElement data, ItemUniqueId accountId)
        {
            ImportProperty(bItem.Properties["AccountContact_FirstName"], data.Attribute("firstname"));
            ImportProperty(bItem.Properties["AccountContact_LastName"], data.Attribute("lastname"));
            ImportProperty(bItem.Properties["AccountContact_Phone1"], data.Attribute("phone"));
            ImportProperty(bItem.Properties["AccountContact_Title"], data.Attribute("wo_ext_title"));
            ImportProperty(bItem.Properties["AccountContact_Function"], data.Attribute("wo_ext_function"));
            ImportLanguageCode(bItem.Properties["AccountContact_Language_Dimension_ID"], data.Attribute("language_id"));
            ImportProperty(bItem.Properties["AccountContact_Salutation"], data.Attribute("salutation_name"));

            // A database account id is set directly; an account still pending in the script is
            // referenced through a ResolveID.
            if (accountId.Id != 0)
            {
                bItem.Properties["AccountContact_Account_ID"].ManagedValue = accountId.Id;
            }
            else
            {
                bItem.Properties["AccountContact_Account_ID"].ManagedValue =
                    new ResolveID(new Nortavex.ObjectModel.ItemUniqueId(accountId.Id, accountId.Boid, accountId.Guid));
            }
        }

        #endregion Account and contact importing methods

        #region DimensionClass importing methods

        /// <summary>
        /// Uses the registry team id when it is set; otherwise takes the first team returned by the
        /// name query. Returns false when neither yields a non-zero id, and Import then refuses to
        /// run. It also sets m_TeamID, which AssignEmployees reads.
        /// </summary>
        private bool CheckBaublattTeam()
        {
            // Team identifier from the registry
            m_TeamID = Constants.Projects.Registry.ConstructionProjectImportDefaultTeam.ValueId;
            if (m_TeamID != 0)
            {
                // the team has been set in the registry, no further checks are needed
                return true;
            }

            // try get team by name
            string queryTeamId = "SELECT TOP 1 Team_ID FROM terpTeams WHERE LOWER(Team_Name) = 'Baublatt'";
            Table tblTeamId = m_Portal.GetTableNoCacheUpdate(queryTeamId);
            bool result = false;
            if (tblTeamId.RowCount > 0)
            {
                m_TeamID = Convert.ToInt64(tblTeamId.GetValue(0, 0));
                if (m_TeamID != 0)
                    result = true;
            }

            return result;
        }

        #endregion DimensionClass importing methods

        #region Utility methods

        /// <summary>
        /// Returns true only when a new project item was created; every other outcome returns
        /// false, with bItem either opened for update or left null.
        /// </summary>
        protected bool GetBusinessItem(ref BusinessItem bItem, string externID)
        {
            bItem = null;
            long result = 0;

            var item = ((ConstructionProjectResolver)m_ItemResolver).ResolveID(externID);            
            if (item != null)
            {
                // A project known with id 0 was queued earlier in this run; it is neither reopened
                // nor created again, so the caller reports it as ignored.
                if (item.Id != 0)
                {
                    result = item.Id;
                }
                else
                {
                    return false;
                }
            }

            if (result == 0)
            {
                if (ImportOption != ImportOption.OverrideOnlyExistingData)
                {
                    // A new item is created only when the import option is not OverrideOnlyExistingData;
                    // the return value true marks the item as new, which drives the code mapping,
                    // employee assignment and create event in the caller.
                    bItem = m_Portal.CreateItem(m_BOGUID, false);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else if (ImportOption == ImportOption.OverrideExistingData || ImportOption == ImportOption.OverrideOnlyExistingData)
            {
                // Existing projects are opened and updated only for OverrideExistingData and
                // OverrideOnlyExistingData; for any other option the method returns false with bItem
                // still null, and the caller reports the project as ignored.
                bItem = m_Portal.OpenItem(result, item.Boid, BusinessItem.OpenStyle.Normal);
                return false;
            }

            return false;
        }        

        /// <summary>
        /// Overload for computed text such as the prefixed code or converted dates; unlike the
        /// XAttribute overload it always calls SetProperty.
        /// </summary>
        private void ImportProperty(BusinessProperty property, string value)
        {
            SetProperty(property.BusinessItem, property.BusinessItem.BusinessObject.PropertyInfos[property.Name], value);
        }

        private string ExternalLanguageIdToPrimeLanguageCode(string externalLanguageId, bool throwOnError)
        {
            string result = null;
            if (!string.IsNullOrEmpty(externalLanguageId))
            {
                if (String.Compare(externalLanguageId, "1") == 0)
                {
                    result = "D";
                }
                else if (String.Compare(externalLanguageId, "2") == 0)
                {
                    result = "F";
                }
                else if (String.Compare(externalLanguageId, "3") == 0)
                {
                    result = "I";
                }
                else
                {
                    long languageItemId = m_Portal.Cache.get_LookupItemID(Nortavex.Business.Constants.Common.Objects.Language.Guid, externalLanguageId, "[{Dimension_Code}]");
                    if (languageItemId == 0)
                        languageItemId = m_Portal.Cache.get_LookupItemID(Nortavex.Business.Constants.Common.Objects.Language.Guid, externalLanguageId, "[{Caption_Caption[{CurrentLanguage}]}]");
                    if (languageItemId != 0)
                    {
                        result = m_Portal.Cache.GetItemText(languageItemId, "[{Dimension_Code}]");
                    }
                }
            }

            if (result == null)
            {
                string msg = $"Cannot map language id [{externalLanguageId}] to a prime language. Expected values [1,2,3] or any of the prime language codes or names in the current user language";
                if (throwOnError)
                {
                    throw new ArgumentOutOfRangeException(msg);
                }
                else
                {
                    result = "D";
                    _OnAction(this, msg);
                }
            }

            return result;
        }
        #endregion
    }
}
