/*
 * Runs a form that gathers defaults for importing appointments from an iCal file and then starts
 * the import. OnCreate registers nine ID properties, and OnLayout binds five list controls, wiring
 * their add and remove events. For additional relations and external participants, OnLayout also
 * adds typed toolbar items whose clicks OnMenuItemClickInternal routes to browse actions. Every
 * add path ends in BrowseForListItems, which excludes IDs already listed and appends the user's
 * picks. ImportAppointments checks that team or project security has its team or project, copies
 * the properties and list IDs into ImportSettings, resolves the file path, runs
 * AppointmentImporter and shows its summary. The list fields and menu dictionaries are set only in
 * OnLayout, so the handlers and menu routing depend on it having run.
 */
namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using OblaTec.BW2Browser;
    using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BW2Browser.Tools;
    using OblaTec.BusinessSuite;

    using static Nortavex.Business.Constants;
    using Nortavex.Controls.Calendar;
    using Nortavex.Utils;

    using Info = Nortavex.Business.Constants.Info;

    /// <summary>
    /// The class is a form of the business framework and also serves as an IImportWizard. Callers
    /// through that interface reach Show, ImportAppointments and the path members.
    /// </summary>
    public class ImportWizard : BusinessSuiteBase, IImportWizard
    {
        /// <summary>
        /// These names are used both to create the properties in OnCreate and to read them in
        /// ImportAppointments. A renamed constant changes both places, but the form's own bindings
        /// must still use the same name.
        /// </summary>
        private const string AccountPropertyName = "Runtime_Account_ID";
        private const string ContactPropertyName = "Runtime_AccountContact_ID";
        private const string PersonalContactPropertyName = "Runtime_PersonnelContact_ID";
        private const string ProjectPropertyName = "Runtime_Project_ID";
        private const string ProjectTaskPropertyName = "Runtime_ProjectTask_ID";
        private const string AppointmentTypePropertyName = "Runtime_AppointmentType_ID";
        private const string SecurityPropertyName = "Runtime_Private_Dimension_ID";
        private const string ResponsibleEmployeePropertyName = "Runtime__AssignedTo_Personnel_ID";
        private const string ResponsibleTeamPropertyName = "Runtime__AssignedTo_Team_ID";

        /// <summary>
        /// These are control names on the form host. They are looked up once in OnLayout for wiring
        /// and again in ImportAppointments to collect the IDs, so both lookups must resolve to the
        /// same List controls.
        /// </summary>
        private const string TagsPropertyName = "ListTags";
        private const string AdditionalRelationsPropertyName = "ListAdditionalRelations";
        private const string AdditionalParticipantsPropertyName = "ListAdditionalParticipants";
        private const string ExternalParticipantsPropertyName = "ListExternalParticipants";
        private const string RessourcesPropertyName = "ListRessources";

        /// <summary>
        /// These fields stay null until OnLayout runs. OnClose checks them for null, but the add
        /// and remove handlers use them directly.
        /// </summary>
        private List listTags;
        private List listAdditionalRelations;
        private List listAdditionalParticipants;
        private List listExternalParticipants;
        private List listRessources;

        /// <summary>
        /// The keys are the MenuItem instances created in OnLayout, not their names.
        /// OnMenuItemClickInternal looks up the clicked instance to find the browse action to run.
        /// </summary>
        private IDictionary<MenuItem, Action> externalParticipantsMenuActions;
        private IDictionary<MenuItem, Action> additionalRelationsMenuActions;

        public ImportSettings ImportSettings { get; private set; }

        /// <summary>
        /// When this is set before ImportAppointments, the file dialog is skipped. The import
        /// clears it again in every case.
        /// </summary>
        public string FilePath { get; set; }

        #region LifeCycle

        /// <summary>
        /// Creates all form properties.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();

            // Each reference property starts at 0, meaning no selection. ImportAppointments treats
            // 0 as missing for the team and project checks.
            Properties.Add(AccountPropertyName, BusinessPropertyDataTypeEnum.tID, Accounts.Groups.Accounts.Guid, "", 0);
            Properties.Add(ContactPropertyName, BusinessPropertyDataTypeEnum.tID, Accounts.Groups.Contacts.Guid, "", 0);
            Properties.Add(PersonalContactPropertyName, BusinessPropertyDataTypeEnum.tID, Accounts.Objects.PrivateContact.Guid, "", 0);
            Properties.Add(ProjectPropertyName, BusinessPropertyDataTypeEnum.tID, Projects.Groups.Projects.Guid, "", 0);
            Properties.Add(ProjectTaskPropertyName, BusinessPropertyDataTypeEnum.tID, Projects.Groups.WorkPackages.Guid, "", 0);
            Properties.Add(AppointmentTypePropertyName, BusinessPropertyDataTypeEnum.tID, Activities.Objects.AppointmentType.Guid, "", 0);
            // ImportAppointments compares this value against the team and project security
            // dimension IDs to decide which extra selection is required.
            Properties.Add(SecurityPropertyName, BusinessPropertyDataTypeEnum.tID, Common.Objects.Security.Guid, "", 0);
            Properties.Add(ResponsibleEmployeePropertyName, BusinessPropertyDataTypeEnum.tID, Organization.Groups.Employees.Guid, "", 0);
            // This team must be non-zero when the team security dimension is chosen, or the import
            // stops with a message.
            Properties.Add(ResponsibleTeamPropertyName, BusinessPropertyDataTypeEnum.tID, Organization.Objects.Team.Guid, "", 0);
        }

        /// <summary>
        /// Initialises all form controls.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            // The controls are looked up by the same names used later in ImportAppointments. A
            // missing or differently typed control leaves the field null and fails on the next
            // line.
            this.listTags = this.Host[TagsPropertyName] as List;
            // Adding is redirected to a browse dialog. The handler appends the chosen items to the
            // list itself and leaves the passed item untouched.
            this.listTags.OnAddItem += this.ListTagsControl_OnAddItem;
            this.listTags.AfterRemoveItem += this.ListTagsControl_AfterRemoveItem;
            listTags.ShowUpDown = false;
            // Only the icon changes here. The generic Add entry stays, and using it raises
            // OnAddItem, which leads to the tag browse.
            listTags.MenuItem.FindMenuItem("Add").PictureID = "AdmIdentifier";

            this.listAdditionalRelations = this.Host[AdditionalRelationsPropertyName] as List;
            this.listAdditionalRelations.OnAddItem += this.ListAdditionalRelationsControl_OnAddItem;
            this.listAdditionalRelations.AfterRemoveItem += this.ListAdditionalRelationsControl_AfterRemoveItem;
            listAdditionalRelations.ShowUpDown = false;
            // The generic "Add" entry is removed because this list is filled through the typed
            // toolbar items below, one per kind of object.
            this.RemoveNewMenuItem(this.listAdditionalRelations);

            // Each entry pairs a menu item keyed with the "AdditionalRelation" prefix with a
            // browse of one object type on its own ID column. For example, the account item
            // browses accounts filtered on Account_ID, and the support request item browses on
            // Case_ID.
            additionalRelationsMenuActions = new Dictionary<MenuItem, Action>
            {
                { this.Menus.Add("AdditionalRelationAccount", string.Empty, "accounts", "Account"), () => this.BrowseItemsForList(Accounts.Objects.Account.Guid, "Account_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationContact", string.Empty, "ClbContact", "*AccountContact_ID"), () => this.BrowseItemsForList(Accounts.Objects.Contact.Guid, "AccountContact_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationPersonnel", string.Empty, "AdmEmployee", "*Personnel_ID"), () => this.BrowseItemsForList(Organization.Objects.Employee.Guid, "Personnel_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationProject", string.Empty, "CrmProjectsProject", "*_Project_ID"), () => this.BrowseItemsForList(Projects.Objects.Project.Guid, "Project_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationProduct", string.Empty, "LogProductsProduct", "*Product_ID"), () => this.BrowseItemsForList(Products.Objects.Product.Guid, "Product_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationProductVariant", string.Empty, "LogProductsProductvariant", "*_ProductVariant_ID"), () => this.BrowseItemsForList(Products.Objects.Variant.Guid, "ProductVariant_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationCompany", string.Empty, "AdmCompany", "Account_LastName"), () => this.BrowseItemsForList(Organization.Objects.Company.Guid, "Company_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationCompanySite", string.Empty, "AdmCompanySite", "*CompanySite_ID"), () => this.BrowseItemsForList(Organization.Objects.CompanySite.Guid, "CompanySite_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationActivities", string.Empty, "ClbActivities", "Activities"), () => this.BrowseItemsForList(Activities.Groups.Activities.Guid, "Activity_ID", this.listAdditionalRelations) },
                { this.Menus.Add("AdditionalRelationCustomerService", string.Empty, "CrmCustomerService", "Helpdesk"), () => this.BrowseItemsForList(CustomerServices.Objects.SupportRequest.Guid, "Case_ID", this.listAdditionalRelations) }
            };
            // Each menu item gets its own new toolbar cell on the list.
            this.AddToolbarMenuItems(listAdditionalRelations, additionalRelationsMenuActions.Keys);

            this.listAdditionalParticipants = this.Host[AdditionalParticipantsPropertyName] as List;
            this.listAdditionalParticipants.OnAddItem += this.ListAdditionalParticipantsControl_OnAddItem;
            this.listAdditionalParticipants.AfterRemoveItem += this.ListAdditionalParticipantsControl_AfterRemoveItem;
            listAdditionalParticipants.ShowUpDown = false;
            // This list keeps its generic Add entry, which runs the employee browse in its
            // OnAddItem handler.
            listAdditionalParticipants.MenuItem.FindMenuItem("Add").PictureID = "AdmEmployee";

            this.listExternalParticipants = this.Host[ExternalParticipantsPropertyName] as List;
            this.listExternalParticipants.OnAddItem += this.ListExternalParticipantsControl_OnAddItem;
            this.listExternalParticipants.AfterRemoveItem += this.ListExternalParticipantsControl_AfterRemoveItem;
            this.listExternalParticipants.ShowUpDown = false;
            // As for the additional relations, adding is done only through the typed toolbar
            // items, account, contact and personal contact.
            this.RemoveNewMenuItem(this.listExternalParticipants);

            // These three keys share the "ExternalParticipant" prefix that OnMenuItemClickInternal
            // routes on. Their order as written is what the drop-down below relies on.
            externalParticipantsMenuActions = new Dictionary<MenuItem, Action>
            {
                { this.Menus.Add("ExternalParticipantAccount", string.Empty, "accounts", "Account"), () => this.BrowseItemsForList(Accounts.Objects.Account.Guid, "Account_ID", this.listExternalParticipants) },
                { this.Menus.Add("ExternalParticipantContact", string.Empty, "ClbContact", "BusinessObject_131c25cc-2c4b-4f8a-8783-551db4613042"), () => this.BrowseItemsForList(Accounts.Objects.Contact.Guid, "AccountContact_ID", this.listExternalParticipants) },
                { this.Menus.Add("ExternalParticipantPersonalContact", string.Empty, "ClbPersContact", "BusinessObject_7316f2e8-b2ae-41df-a657-053080a3f79d"), () => this.BrowseItemsForList(Accounts.Objects.PrivateContact.Guid, "PersonnelContact_ID", this.listExternalParticipants) }
            };
            this.AddToolbarMenuItems(listExternalParticipants, externalParticipantsMenuActions.Keys);

            // The drop-down reuses the same MenuItem instances as the toolbar. Choosing from it
            // still passes a dictionary key to OnMenuItemClickInternal.
            var externalParticipantsDropDownMenu = this.listExternalParticipants.MenuItem.AddDropDownButton(
                "ExternalParticipants",
                externalParticipantsMenuActions.Keys.ToArray(),
                "",
                null,
                "");

            // Index 0 is safe because the dictionary above always holds three entries. The first
            // one, the account, becomes the default button action.
            externalParticipantsDropDownMenu.SelectedItem = externalParticipantsDropDownMenu.DropDownItems[0];
            externalParticipantsDropDownMenu.ButtonItem = externalParticipantsDropDownMenu.DropDownItems[0];

            // Resources have no typed menu items. They are added only through the generic Add
            // entry and its OnAddItem handler.
            this.listRessources = this.Host[RessourcesPropertyName] as List;
            this.listRessources.OnAddItem += this.ListRessourcesControl_OnAddItem;
            this.listRessources.AfterRemoveItem += this.ListRessourcesControl_AfterRemoveItem;
            listRessources.ShowUpDown = false;
            listRessources.MenuItem.FindMenuItem("Add").PictureID = "resource";
        }

        /// <param name="cancel">
        /// </param>
        protected override void OnClose(ref bool cancel)
        {
            // The base runs first because it receives cancel by reference and may set it. The
            // check below then sees the final decision.
            base.OnClose(ref cancel);

            // Handlers are detached only when the close goes ahead; a cancelled close keeps the
            // form working. The null checks cover a close before OnLayout has set the fields.
            if (!cancel)
            {
                if (this.listTags != null)
                {
                    this.listTags.OnAddItem -= this.ListTagsControl_OnAddItem;
                    this.listTags.AfterRemoveItem -= this.ListTagsControl_AfterRemoveItem;
                }

                if (this.listAdditionalRelations != null)
                {
                    this.listAdditionalRelations.OnAddItem -= this.ListAdditionalRelationsControl_OnAddItem;
                    this.listAdditionalRelations.AfterRemoveItem -= this.ListAdditionalRelationsControl_AfterRemoveItem;
                }

                if (this.listAdditionalParticipants != null)
                {
                    this.listAdditionalParticipants.OnAddItem -= this.ListAdditionalParticipantsControl_OnAddItem;
                    this.listAdditionalParticipants.AfterRemoveItem -= this.ListAdditionalParticipantsControl_AfterRemoveItem;
                }

                if (this.listExternalParticipants != null)
                {
                    this.listExternalParticipants.OnAddItem -= this.ListExternalParticipantsControl_OnAddItem;
                    this.listExternalParticipants.AfterRemoveItem -= this.ListExternalParticipantsControl_AfterRemoveItem;
                }

                if (this.listRessources != null)
                {
                    this.listRessources.OnAddItem -= this.ListRessourcesControl_OnAddItem;
                    this.listRessources.AfterRemoveItem -= this.ListRessourcesControl_AfterRemoveItem;
                }
            }
        }

        /// <summary>
        /// The lookup may find nothing, in which case the list's menu is left as it is.
        /// </summary>
        private void RemoveNewMenuItem(List list)
        {
            var addItemMenuItem = list.MenuItem.FindMenuItem("Add");

            if (addItemMenuItem != null)
            {
                addItemMenuItem.Remove();
            }
        }

        /// <summary>
        /// For each item, a new cell is created and the item is placed into it. Calling this twice
        /// would add every item again.
        /// </summary>
        private void AddToolbarMenuItems(List list, ICollection<MenuItem> menuItems)
        {
            foreach (var menuItem in menuItems)
            {
                var cell = list.ToolBar.AddCell(false);
                list.ToolBar.Add(menuItem, true, cell);
            }
        }

        /// <summary>
        /// Opens a multi-select browse of the given object type that leaves out items already in
        /// the list. The ID column name has to match the browsed object type.
        /// </summary>
        private void BrowseItemsForList(string boGuid, string itemIdName, List list)
        {
            // The filter excludes what is already listed. For example, listed IDs 12 and 40 with
            // itemIdName "Account_ID" give "Account_ID NOT IN (0, 12, 40)". An empty list gives
            // "NOT IN (0)", and the leading 0 keeps the IN list non-empty in both cases.
            this.BrowseForListItems(
                list,
                listedIds =>
                {
                    // BrowseMultiSelect takes this argument by reference. Its value after the call
                    // is not read.
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        boGuid,
                        itemIdName + " NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")",
                        null,
                        ref button,
                        null);
                });
        }

        /// <param name="sender">The sender of the event.</param>
        /// <param name="Button">The mouse button used.</param>
        protected override void OnMenuItemClickInternal(MenuItem sender, System.Windows.Forms.MouseButtons Button)
        {
            // The base handling runs before the routing below, for every menu item clicked on this
            // form.
            base.OnMenuItemClickInternal(sender, Button);

            IDictionary<MenuItem, Action> menuAction = new Dictionary<MenuItem, Action>();
            // Routing relies on the key prefixes used in OnLayout, "AdditionalRelation" and
            // "ExternalParticipant". Any other key leaves the empty dictionary in place and the
            // method returns below.
            if (sender.Key.StartsWith("AdditionalRelation"))
            {
                menuAction = this.additionalRelationsMenuActions;
            }
            else if (sender.Key.StartsWith("ExternalParticipant"))
            {
                menuAction = this.externalParticipantsMenuActions;
            }

            if (menuAction.IsEmpty())
            {
                return;
            }

            Action action;
            // The lookup uses the MenuItem instance created in OnLayout, so a click from another
            // item with a matching prefix does nothing.
            if (!menuAction.TryGetValue(sender, out action))
            {
                return;
            }

            // The action runs the browse bound in OnLayout, which appends the picks to that
            // dictionary's list.
            action?.Invoke();
        }

        /// <summary>
        /// Besides excluding tags already listed on Dimension_ID, the filter adds a condition from
        /// GetIdentifierSqlWhere built for the tag object and the appointments group.
        /// </summary>
        private void ListTagsControl_OnAddItem(ref ListItem item)
        {
            this.BrowseForListItems(
                this.listTags,
                listedIds =>
                {
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        Common.Objects.Tag.Guid,
                        "Dimension_ID NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")"
                        + " AND " + GetIdentifierSqlWhere(Common.Objects.Tag.Guid, new[] { Activities.Groups.Appointments.Guid }),
                        null,
                        ref button,
                        null);
                });
        }

        /// <summary>
        /// This runs after each removal and is shared in form by all five lists.
        /// </summary>
        private void ListTagsControl_AfterRemoveItem(ListItem item)
        {
            this.SelectFirst(this.listTags);
        }

        /// <summary>
        /// This generic add browses the additional-relations group on Item_ID. The typed toolbar
        /// items instead browse each object type on its own ID column.
        /// </summary>
        private void ListAdditionalRelationsControl_OnAddItem(ref ListItem item)
        {
            this.BrowseForListItems(
                this.listAdditionalRelations,
                listedIds =>
                {
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        Activities.Groups.AdditionalRelations.Guid,
                        "Item_ID NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")",
                        null,
                        ref button,
                        null);
                });
        }

        private void ListAdditionalRelationsControl_AfterRemoveItem(ListItem item)
        {
            this.SelectFirst(this.listAdditionalRelations);
        }

        /// <summary>
        /// Participants are employees, so listed IDs are excluded on Personnel_ID.
        /// </summary>
        private void ListAdditionalParticipantsControl_OnAddItem(ref ListItem item)
        {
            this.BrowseForListItems(
                this.listAdditionalParticipants,
                listedIds =>
                {
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        Organization.Objects.Employee.Guid,
                        "Personnel_ID NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")",
                        null,
                        ref button,
                        null);
                });
        }

        private void ListAdditionalParticipantsControl_AfterRemoveItem(ListItem item)
        {
            this.SelectFirst(this.listAdditionalParticipants);
        }

        /// <summary>
        /// This browses the external-participants group on Item_ID, whereas the three typed items
        /// filter on Account_ID, AccountContact_ID or PersonnelContact_ID.
        /// </summary>
        private void ListExternalParticipantsControl_OnAddItem(ref ListItem item)
        {
            this.BrowseForListItems(
                this.listExternalParticipants,
                listedIds =>
                {
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        Activities.Groups.ExternalParticipants.Guid,
                        "Item_ID NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")",
                        null,
                        ref button,
                        null);
                });
        }

        private void ListExternalParticipantsControl_AfterRemoveItem(ListItem item)
        {
            this.SelectFirst(this.listExternalParticipants);
        }

        /// <summary>
        /// Resources are excluded on Resource_ID, the ID column of the resource object browsed
        /// here.
        /// </summary>
        private void ListRessourcesControl_OnAddItem(ref ListItem item)
        {
            this.BrowseForListItems(
                this.listRessources,
                listedIds =>
                {
                    var button = default(MessageBoxButton);
                    return this.BrowseMultiSelect(
                        Activities.Objects.Resource.Guid,
                        "Resource_ID NOT IN (0" + string.Concat(listedIds.Select(id => ", " + id)) + ")",
                        null,
                        ref button,
                        null);
                });
        }

        private void ListRessourcesControl_AfterRemoveItem(ListItem item)
        {
            this.SelectFirst(this.listRessources);
        }

        /// <summary>
        /// Reads the IDs already in the list, lets the browse callback exclude them, and appends
        /// what the user picked with its display text. A null result from the callback adds
        /// nothing, but the list is refreshed in every case.
        /// </summary>
        private void BrowseForListItems(List l, System.Func<IEnumerable<long>, IEnumerable<long>> browse)
        {
            // The same collection is read for the existing keys and then appended to, so the picks
            // land directly in the control's items.
            var items = l.abf;

            var listedIds = new List<long>();

            // The bound i <= Count - 1 is the same as i < Count. An empty list runs no iterations
            // and passes an empty sequence to the callback.
            for (var i = 0; i <= items.Count - 1; i++)
            {
                // List keys hold the object IDs; they must convert to Int64, or the conversion
                // throws.
                listedIds.Add(System.Convert.ToInt64(items[i].Key));
            }

            // The callback builds the NOT IN filter from these IDs, so the browse itself keeps
            // already listed items out. No duplicate check happens on the returned IDs.
            var foundIds = browse(listedIds);

            if (foundIds != null)
            {
                // Each picked ID becomes the item key, which GetListItemIds later converts back to
                // Int64. The display text comes from the portal cache.
                foreach (var foundAccountId in foundIds)
                {
                    // Insert it in the dbList
                    items.Add(foundAccountId, this.Portal.Cache.GetItemTextMedium(foundAccountId));
                }
            }

            // The refresh also runs when nothing was picked.
            l.Refresh();
        }

        /// <summary>
        /// Keeps a selection after a removal; an empty list is left unchanged.
        /// </summary>
        private void SelectFirst(List l)
        {
            // Only the first item is selected. Other items keep whatever selection state they had.
            if (l.abf.Count > 0)
            {
                l.abf[0].Selected = true;
            }
        }

        /// <summary>
        /// The method leaves early with a message when a security rule fails. Otherwise it builds
        /// the settings and runs the import only when a file path is known.
        /// </summary>
        public void ImportAppointments()
        {
            try
            {
                // used to display localizable messages
                var showInformationInfo = new ShowInformationInfo();
                // The container is bound to this form before any message is shown. Both the
                // validation messages and the import summary go through it.
                var showInformationContainer = ContainerFactory.GetItem<IInteractive>();
                showInformationContainer.Init(this);

                // A value of 0 means nothing was chosen. Team security needs a team, so the import
                // stops here with a message rather than creating appointments without one.
                if (Properties[SecurityPropertyName].ValueAsInt64 == Common.Dimensions.SecurityTeam.Id
                    && Properties[ResponsibleTeamPropertyName].ValueAsInt64 == 0)
                {
                    // The key and default text form a localizable message that the translator
                    // resolves before display.
                    var errorMessage = new LocalizableMessage(
                        "TeamMissingForSecurityType",
                        "A team must be selected for this security type.");

                    showInformationInfo.Message = LocalizableMessageTranslator.Translate(errorMessage);
                    showInformationContainer.ShowInformation(showInformationInfo);

                    return;
                }

                // Checked after the team rule, so only one message is shown per attempt; project
                // security needs a project.
                if (Properties[SecurityPropertyName].ValueAsInt64 == Common.Dimensions.SecurityProject.Id
                    && Properties[ProjectPropertyName].ValueAsInt64 == 0)
                {
                    var errorMessage = new LocalizableMessage(
                        "ProjectMissingForSecurityType",
                        "A project must be selected for this security type.");

                    showInformationInfo.Message = LocalizableMessageTranslator.Translate(errorMessage);
                    showInformationContainer.ShowInformation(showInformationInfo);

                    return;
                }

                // The settings are built only after both checks pass, so an importer never sees an
                // invalid security combination.
                var importer = new AppointmentImporter(
                    new ImportSettings
                    {
                        Account = Properties[AccountPropertyName].ValueAsInt64,
                        Contact = Properties[ContactPropertyName].ValueAsInt64,
                        PersonalContact = Properties[PersonalContactPropertyName].ValueAsInt64,
                        Project = Properties[ProjectPropertyName].ValueAsInt64,
                        ProjectTask = Properties[ProjectTaskPropertyName].ValueAsInt64,
                        AppointmentType = Properties[AppointmentTypePropertyName].ValueAsInt64,
                        Security = Properties[SecurityPropertyName].ValueAsInt64,
                        ResponsibleEmployee = Properties[ResponsibleEmployeePropertyName].ValueAsInt64,
                        ResponsibleTeam = Properties[ResponsibleTeamPropertyName].ValueAsInt64,
                        Tags = this.GetListItemIds(Host[TagsPropertyName] as List).ToList(),
                        AdditionalRelations = this.GetListItemIds(Host[AdditionalRelationsPropertyName] as List).ToList(),
                        AdditionalParticipants = this.GetListItemIds(Host[AdditionalParticipantsPropertyName] as List).ToList(),
                        ExternalParticipants = this.GetListItemIds(Host[ExternalParticipantsPropertyName] as List).ToList(),
                        Ressources = this.GetListItemIds(Host[RessourcesPropertyName] as List).ToList()
                    },
                    Portal);

                // A path set from outside skips the dialog. If the dialog is cancelled, the path
                // stays empty and nothing is imported.
                if (string.IsNullOrEmpty(FilePath))
                {
                    this.FilePath = FileDialog.OpenFile(string.Empty, "iCal Files (*.ics)|*.ics");
                }

                if (!string.IsNullOrEmpty(this.FilePath))
                {
                    // The importer gets the settings captured above. The list IDs were copied with
                    // ToList when the settings were built, so later changes to the lists do not
                    // reach this run.
                    var result = importer.ImportAppointments(this.FilePath);

                    // The result's Summary is translated and shown like the validation messages,
                    // through the same info object and container.
                    showInformationInfo.Message = LocalizableMessageTranslator.Translate(result.Summary);
                    showInformationContainer.ShowInformation(showInformationInfo);
                }
            }
            finally
            {
                // Cleared on every exit, including the validation returns and exceptions, so the
                // next call opens the file dialog again instead of reusing the previous path.
                this.FilePath = string.Empty;
            }
        }

        /// <summary>
        /// Yields IDs in list order; the Key of each item must convert to Int64, as in
        /// BrowseForListItems.
        /// </summary>
        private IEnumerable<long> GetListItemIds(List list)
        {
            // IDs are yielded lazily one at a time. ImportAppointments calls ToList at once, so
            // the lists are read while the settings are built.
            for (var i = 0; i < list.abf.Count; i++)
            {
                yield return System.Convert.ToInt64(list.abf[i].Key);
            }
        }

        /// <summary>
        /// Explicit interface implementation, so callers holding IImportWizard reach the base
        /// form's Show.
        /// </summary>
        void IImportWizard.Show()
        {
            // This forwards to the base form's Show, since the interface member is otherwise not
            // exposed under that name on the class.
            base.Show();
        }

        #endregion
    }
}
