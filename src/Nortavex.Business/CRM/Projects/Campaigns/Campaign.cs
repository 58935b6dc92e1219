/*
 * Manages a campaign project item in the desktop client. It wires grid events to these actions:
 * adding and removing campaign targets, creating follow-up projects, template selectors and
 * workflow definitions, and importing copies of existing ones. It also queues per-target
 * generation jobs and starts workflows for the selected targets. Target creation and deletion go
 * through an ICampaignTargetService, which is only obtained once the campaign is saved. The
 * newsletter flag and the subscription type are coupled: clearing the flag forces NoOptIn and
 * locks the type, and saving refuses changes to either once targets exist. The one exception is
 * the shared conversion action, which sets ForceSubscriptionTypeChange and saves the campaign and
 * all its targets in one transactional script.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Global;
using Application = OblaTec.BW2Browser.Application;
using static Nortavex.Business.Constants;
using Nortavex.Controls;
using Nortavex.Controls.Dashboard;
using Nortavex.Controls.Dashboard.DataSource;
using Nortavex.Controls.Scheduler;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Projects.CampaignTargetGeneration;
using Nortavex.ObjectModel;
using Nortavex.Workflows;
using OblaTec.BusinessSuite.Projects;
using OblaTec.BusinessSuite.Activities;
using Control = OblaTec.BW2Browser.Forms.Control;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    /// <summary>
    /// Project item for campaigns: all behaviour hangs off the base item's lifecycle hooks (create,
    /// layout, property change, save, control and menu events) overridden below.
    /// </summary>
    public class Campaign : ProjectBase
    {
        #region fields
        
        /// <summary>
        /// Backing field for ActivitiesGenerationMenu; it is set to null when the template selector
        /// or workflow grids refresh, so the next context menu reloads its entries from the
        /// database.
        /// </summary>
        private GenerationMenu m_GenerationMenu;


        /// <summary>
        /// One entry per "add target" menu: the menu key, the business object info that supplies
        /// caption and picture, and whether the entry is offered only for newsletter campaigns.
        /// AddMenus registers these keys and QueryNewItemMember lists them in this order, so the
        /// subscriber entry appears only when IsNewsletter is true.
        /// </summary>
        private static readonly (string menuKey, Nortavex.Business.Constants.Info boi, bool newsletterOnly)[] AddTargetMenus = new (string menuKey, Business.Constants.Info boi, bool newsletterOnly)[]
        {
            ("CreateTargetsByAccounts", Business.Constants.Accounts.Objects.Account, false),
            ("CreateTargetsByContacts", Business.Constants.Accounts.Objects.Contact, false),
            ("CreateTargetsByPersonnels", Business.Constants.Organization.Objects.Employee, false),
            ("CreateTargetsBySubscriber", Business.Constants.Projects.Objects.CampaignSubscriber, true),
        };
        
        /// <summary>
        /// When true, OnBeforeSave skips the rule that forbids changing the newsletter flag or
        /// subscription type while targets exist; only the private conversion method sets it, and
        /// nothing here clears it again.
        /// </summary>
        private bool ForceSubscriptionTypeChange;
        
        #endregion properties


        /// <summary>
        /// Cast directly from the stored integer, so any stored value becomes an enum value without
        /// range checking.
        /// </summary>
        public CampaignSubscriptionType CampaignSubscriptionType
        {
            get => (CampaignSubscriptionType) Properties["Project_CampaignSubscriptionType"].ValueAsInt32;
        }
        public bool IsNewsletter
        {
            get => Properties["Project_IsNewsletter"].ValueAsBoolean;
        }
        #region private properties
        
        /// <summary>
        /// Creates the generation menu on first access and reuses it until OnControlEvent drops the
        /// cached instance.
        /// </summary>
        private GenerationMenu ActivitiesGenerationMenu
        {
            get
            {
                if (m_GenerationMenu == null)
                {
                    m_GenerationMenu = new GenerationMenu(this);
                }
                return m_GenerationMenu;
            }
        }
        #endregion properties

        #region events

        /// <summary>
        /// Menus must exist before OnLayout places the import buttons on grid toolbars and before
        /// SetReadOnly toggles them; the subscription type list is filled from the enum's names
        /// with the given prefix.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            
            AddMenus();
            
            Properties["Project_CampaignSubscriptionType"].SetListItemsFromEnum(typeof(CampaignSubscriptionType), "CampaignSubscriptionType_");
        }

        /// <summary>
        /// Registers the target menus from AddTargetMenus, the "CampaignActions" parent that
        /// GenerationMenu refills, and two import menus. Any exception is logged and swallowed, so
        /// the item still opens, but menus after the failing step are not registered; later code
        /// guards with KeyExists or its own try/catch.
        /// </summary>
        private void AddMenus()
        {
            try
            {
                foreach (var (key, boi, _) in AddTargetMenus)
                {
                    var biInfo = Portal.ConfigurationInfo.BusinessObjectInfos[boi.Id];
                    Menus.Add(key, biInfo.CaptionKey, biInfo.PictureKey, "");
                }
                Menus.Add("CampaignActions", "Actions", "activities", "");
                Menus.Add("CopyWorkflowDefinition", "Import", "AdmImport", "");
                Menus.Add("CopyActivityTemplateSelector", "Import", "AdmImport", "");
            }
            catch (Exception e)
            {
                Portal.Trace.Log(e, this);
            }
        }

        /// <summary>
        /// Toolbar buttons are added after the base layout so the named grids already exist in the
        /// host.
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();
            
            ConfigureToolbarButtons();
        }

        /// <summary>
        /// Only the newsletter flag is watched here. Clearing it resets the type to NoOptIn, the
        /// one value OnBeforeSave accepts for non-newsletter campaigns. Setting it leaves the type
        /// as it was, and SetReadOnly then unlocks or locks the type field.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            
            string name = sender.Name;
            if (name == "Project_IsNewsletter")
            {
                if (!sender.ValueAsBoolean)
                {
                    Properties["Project_CampaignSubscriptionType"].ManagedValue = (int)CampaignSubscriptionType.NoOptIn;
                }
                SetReadOnly();
            }
        }

        /// <summary>
        /// Enforces two rules before the base save proceeds, both by throwing a cancellation
        /// exception. First, while targets exist, neither the flag nor the type may change unless
        /// ForceSubscriptionTypeChange is set. Second, a non-newsletter campaign must have the type
        /// NoOptIn.
        /// </summary>
        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);
            
            if (!ForceSubscriptionTypeChange)
            {
                if (Properties["Project_CampaignSubscriptionType"].HasChanged || Properties["Project_IsNewsletter"].HasChanged)
                {
                    // An unsaved campaign (ID 0) counts as having no targets, so a new campaign
                    // can set both fields freely.
                    int targetCount = LoadTargetCount();
                    if (targetCount != 0)
                    {
                        throw new BW2CancelledException("CampaignSubscriptionTypeCannotBeChanged", null);
                    }
                }
            }
            // Example: IsNewsletter false with any type other than NoOptIn cancels the save, and
            // the message contains the enum name of the offending type.
            if (!IsNewsletter)
            {
                if (this.CampaignSubscriptionType != CampaignSubscriptionType.NoOptIn)
                {
                    throw new BW2CancelledException($"Subscription type {this.CampaignSubscriptionType} requires active {"IsNewsletter"}");
                }
            }
        }

        /// <summary>
        /// Static delete hook. Unchecked and hard deletes pass straight through without checks.
        /// Otherwise the method counts template selector item rows that reference this item. If any
        /// exist, it throws a localized exception naming the template selector type as child and
        /// the deleted type as parent; with none, it hands control to the base class handler via
        /// the reflection helper.
        /// </summary>
        public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
        {
            if (DeleteInfo.IsDeletingUnchecked || DeleteInfo.HardDelete)
            {
                return;
            }
            long dependenciesCount = Convert.ToInt32(DeleteInfo.Portal.GetSQLValue("SELECT COUNT(1) FROM terpActivityTemplatesSelectorsItems WHERE ActivityTemplateSelectorItem_Item_ID = " + ItemID));
            if (dependenciesCount > 0)
            {
                var exception = new LocalizableException("DeleteDependency", "Entries of type [{Child}] forbid deletion of [{Parent}].");
                exception.LocalizableMessage.SetString("Child", DeleteInfo.Portal.Cache.GetItemTextMedium(Nortavex.Business.Constants.Activities.Objects.TemplateSelector.Id));
                exception.LocalizableMessage.SetString("Parent", DeleteInfo.Portal.Cache.GetItemTextMedium(BOI.ID));
                throw exception;
            }
            // Reached only when no template selector item references this item.
            ReflectionInfo.InvokeBaseClass();
        }

        /// <summary>
        /// The import menus follow the item's ReadOnly state, and KeyExists guards against AddMenus
        /// having stopped early. The subscription type field depends only on IsNewsletter, even
        /// when the item itself is editable.
        /// </summary>
        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            if (Menus.KeyExists("CopyWorkflowDefinition"))
            {
                Menus["CopyWorkflowDefinition"].Enabled = !ReadOnly;
            }
            if (Menus.KeyExists("CopyActivityTemplateSelector"))
            {
                Menus["CopyActivityTemplateSelector"].Enabled = !ReadOnly;
            }
            Properties["Project_CampaignSubscriptionType"].ReadOnly = !IsNewsletter;
        }


        /// <summary>
        /// Routes events by the sender control's name. After the switch, a separate block handles
        /// "MenuItem.NewItem" for several grids, so an event can be processed by both parts.
        /// </summary>
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            switch (sender.Name)
            {
                case "TGActivityTemplateSelectors":
                case "TGWorkflowDefinitions":
                    // A refresh of either grid may mean selectors or workflows linked to this
                    // campaign changed, so the cached menu is dropped and rebuilt on the next
                    // context menu.
                    if(e is TreeGrid.AfterRefreshingData and var AfterRefreshingData)
                    {
                        m_GenerationMenu = null;
                    }
                    break;
                // This guarded label sits before the plain "TGAccounts" label, so context menu
                // events never reach the branch below. The menu queries use the campaign ID, so an
                // unsaved campaign that refuses to save keeps the grid's default context menu.
                case "TGAccounts" when e.Name == "OnShowContextMenu":
                    if (!EnsureObjectIsSaved()) break;
                    ((TreeGrid) sender).RowContextMenu = ActivitiesGenerationMenu.FillActionMenu();
                    break;
                case "CampaignStatisticsDashboard":
                    HandleStatisticsDashboardEvents(e);
                    break;
                // Handles three grid requests on the targets grid. A delete is intercepted here,
                // the new-item dropdown gets the target menus filtered by IsNewsletter, and the
                // DeleteItem entry is disabled for newsletters.
                case "TGAccounts":
                    if (string.Equals(e.Name, "MenuItem.DeleteItem"))
                    {
                        // Newsletter targets cannot be deleted from this grid; the
                        // QueryMenuItemEnabled branch below also disables the delete entry in that
                        // case.
                        if (IsNewsletter)
                        {
                            ShowInformation("NewsletterCampaignTargetDeletionProhibited", "Prime");
                        }
                        else
                        {
                            // IDs are captured now because the deletion runs later through
                            // BeginInvoke.
                            long[] selectedTargetIds = ((TreeGrid)sender).GetSelectedIDs();
                            if (selectedTargetIds.Any() && Ask(YesNoResult.No, "deleteitem") == YesNoResult.Yes)
                            {
                                // Deferring the deletion lets the event handler return first;
                                // DeleteTargets then runs on the form's UI thread.
                                Host.GetForm.BeginInvoke(new MethodInvoker(() => DeleteTargets(selectedTargetIds)));
                            }
                        }

                        // Set in both branches, so the grid's own delete never runs, even when
                        // nothing is selected or the user answers No.
                        e.Handled = true;
                    }
                    else if (string.Equals(e.Name, "QueryNewItemMember"))
                    {
                        ((TreeGrid.QueryNewItemMember)e).NewItemMembers = AddTargetMenus
                            .Where(x => IsNewsletter || !x.newsletterOnly)
                            .Select(x => Menus[x.menuKey])
                            .ToArray();
                        ((TreeGrid.QueryNewItemMember)e).Handled = true;
                    }
                    else if (e.Name == "QueryMenuItemEnabled" && e is TreeGrid.QueryMenuItemEnabled and var qmi && IsNewsletter && qmi.Key == "DeleteItem")
                    {
                        // Reports DeleteItem as disabled only for newsletter campaigns; other keys
                        // keep their default state.
                        qmi.Return = false;
                        qmi.Handled = true;
                    }
                    break;
            }

            // Saving is attempted only for NewItem events because the string test short-circuits
            // first. Each recognised grid marks the event handled, and other senders keep default
            // behaviour.
            if (string.Equals(e.Name, "MenuItem.NewItem") && EnsureObjectIsSaved())
            {
                if (string.Equals(sender.Name, "TGOpportunities"))
                {
                    e.Handled = true;
                    // Opportunities are created with account and contact 0, then opened in a
                    // normal window.
                    ItemUniqueId newItemUniqueId = CreateFollowUpProject(Business.Constants.Projects.Objects.Opportunity.Guid, 0, 0);
                    OpenItem(newItemUniqueId.Id, newItemUniqueId.Boid, BusinessItem.OpenStyle.Normal).Show();
                }
                else if (string.Equals(sender.Name, "TGProjects"))
                {
                    e.Handled = true;
                    // The project type comes from the selected dropdown entry's key, or null when
                    // no entry is selected.
                    if (sender.MenuItem.get_Item("NewItem") is DropDownButtonMenuItem miNew)
                    {
                        ItemUniqueId newItemUniqueId = CreateFollowUpProject(miNew.SelectedItem?.Key, 0, 0);
                        OpenItem(newItemUniqueId.Id, newItemUniqueId.Boid, BusinessItem.OpenStyle.Normal).Show();
                    }
                }
                else if (string.Equals(sender.Name, "TGActivityTemplateSelectors"))
                {
                    e.Handled = true;
                    // The new selector is linked to this campaign, and its source group is fixed
                    // to the campaign target accounts group and made read-only before the dialog
                    // opens.
                    var item = CreateItem(Nortavex.Business.Constants.Activities.Objects.TemplateSelector.Guid);
                    item.Properties["Runtime_RelatedItem_ID"].Value = ID;
                    item.Properties["ActivityTemplateSelector_SourceGroup_BusinessObject_ID"].Value = Business.Constants.Projects.Groups.CampaignTargetAccounts.Id;
                    item.Properties["ActivityTemplateSelector_SourceGroup_BusinessObject_ID"].ReadOnly = true;
                    item.ShowDialog();
                }
                else if (string.Equals(sender.Name, "TGWorkflowDefinitions"))
                {
                    e.Handled = true;
                    // The new workflow definition is linked to this campaign through the runtime
                    // related-item property before the dialog opens.
                    var item = CreateItem(Business.Constants.Common.Objects.WorkflowDefinition.Guid);
                    item.Properties["Runtime_RelatedItem_ID"].Value = ID;
                    item.ShowDialog();
                }
                else if (string.Equals(sender.Name, "TGAccounts"))
                {
                    e.Handled = true;
                    // Passes the selected dropdown key (one of the AddTargetMenus keys) or null;
                    // CreateTargetsByMenuKey ignores null and unknown keys.
                    CreateTargetsByMenuKey(sender.MenuItem.get_Item("NewItem") is DropDownButtonMenuItem btn ? btn.SelectedItem?.Key : null);
                }
            }
        }

        /// <summary>
        /// Import menus are handled and return early. Other keys are matched by prefix against
        /// those built by GenerationMenu.FillActionMenu: "Action_" runs a generation and
        /// "Workflow_" starts workflows.
        /// </summary>
        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            switch (Key)
            {
                case "CopyWorkflowDefinition":
                    CopyWorkflowDefinition();
                    return;
                case "CopyActivityTemplateSelector":
                    CopyActivityTemplateSelector();
                    return;
            }
            if (GenerationMenu.DoesActionKeyMatchTemplate(Key))
            {
                GenerateItems(Key);
            }
            else if (GenerationMenu.DoesActionKeyMatchWorkflow(Key))
            {
                StartWorkflow(Key);
            }
        }

        #endregion
        
        /// <summary>
        /// Creates, saves and closes a project of the given type linked back to this campaign.
        /// Company, site, profit center, cost unit, controlling person and business unit are copied
        /// from the campaign; start and end dates are today and the status is not started. The name
        /// is built as type caption, the "of" caption, the campaign's object caption, then the
        /// campaign name. After saving, the campaign's members are copied to the new project by its
        /// GUID. The returned unique id is then used to reopen the project.
        /// </summary>
        public ItemUniqueId CreateFollowUpProject(string projectBusinessObjectGuid, long accountId, long accountContactId)
        {
            var item = (ProjectBase)CreateItem(projectBusinessObjectGuid);
            try
            {
                item.Properties["Project_Company_ID"].ManagedValue = CompanyId;
                item.Properties["Project_CompanySite_ID"].ManagedValue = CompanySiteId;
                item.Name = Portal.Cache.GetItemTextMedium(item.BusinessObject.ID) + " " + GetCaptionByKey("of") + " " + BusinessObject.CurrentCaption + " " + Name;
                item.Properties["Project_DateStart"].ManagedValue = DateTime.Today;
                item.Properties["Project_DateEnd"].ManagedValue = DateTime.Today;
                item.Properties["Project_Account_ID"].ManagedValue = accountId;
                item.Properties["Project_AccountContact_ID"].ManagedValue = accountContactId;
                item.Properties["Project_Status_Dimension_ID"].ManagedValue = Business.Constants.Projects.Dimensions.ProjectStatusNotStarted.Id;
                item.Properties["Project_Campaign_Project_ID"].ManagedValue = ID;
                item.Properties["Project_ProfitCenter_Dimension_ID"].ManagedValue = Properties["Project_ProfitCenter_Dimension_ID"].ValueAsInt64;
                item.Properties["Project_CostUnit_ID"].ManagedValue = Properties["Project_CostUnit_ID"].ValueAsInt64;
                item.Properties["Project_Controlling_Personnel_ID"].ManagedValue = Properties["Project_Controlling_Personnel_ID"].ValueAsInt64;
                item.Properties["Project_BusinessUnit_Dimension_ID"].ManagedValue = Properties["Project_BusinessUnit_Dimension_ID"].ValueAsInt64;
                item.SaveAndClose();
                ProjectBase.CopyMembers(Portal, ID, item.GUID);
                return item.UniqueId;
            }
            finally
            {
                // Closes the item if it is still open, which covers an exception before or during
                // saving.
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// Counts this campaign's target rows straight from the database without updating the
        /// cache; returns 0 for an unsaved campaign without querying.
        /// </summary>
        private int LoadTargetCount()
        {
            if (ID == 0L)
            {
                return 0;
            }
            Table table = Portal.GetTableNoCacheUpdate(
                $@"SELECT COUNT(*) AS TargetCount
FROM terpCampaignTargets
WHERE CampaignTarget_Project_ID = {ID}");
            return table.GetValueAsInt32(0, "TargetCount");
        }

        /// <summary>
        /// Exceptions are logged and not rethrown, so layout finishes even if a grid or menu is
        /// missing.
        /// </summary>
        private void ConfigureToolbarButtons()
        {
            try
            {
                AddMenuToTreeGrid("TGWorkflowDefinitions", "CopyWorkflowDefinition");
                AddMenuToTreeGrid("TGActivityTemplateSelectors", "CopyActivityTemplateSelector");
            }
            catch (Exception e)
            {
                Portal.Trace.Log(e, this);
            }
        }

        /// <summary>
        /// Adds the menu only when the host has a tree grid with that name and the key is not
        /// already on its toolbar, so repeated layouts do not duplicate the button.
        /// </summary>
        private void AddMenuToTreeGrid(string treeGridName, string menuKey)
        {
            if (Host[treeGridName] is TreeGrid treeGrid && !treeGrid.ToolBar.get_Exists(menuKey))
            {
                treeGrid.ToolBar.Add(Menus[menuKey], true, treeGrid.ToolBar.AddCell(false));
            }
        }

        /// <summary>
        /// Saves the campaign first if needed, because the service works with its ID. If saving is
        /// refused it throws, so callers abort. Being virtual, a subclass can supply a different
        /// service.
        /// </summary>
        protected virtual ICampaignTargetService GetTargetCreationService()
        {
            if (EnsureObjectIsSaved())
            {
                return ContainerFactory.GetItem<ICampaignTargetService>();
            }
            throw new InvalidOperationException();
        }

        /// <summary>
        /// Dispatches the keys from AddTargetMenus to the matching creator; null or any other key
        /// does nothing.
        /// </summary>
        private void CreateTargetsByMenuKey(string? addTargetMenuKey)
        {
            switch (addTargetMenuKey)
            {
                case "CreateTargetsByAccounts":
                    CreateTargetsByAccounts();
                    break;
                case "CreateTargetsByContacts":
                    CreateTargetsByContacts();
                    break;
                case "CreateTargetsByPersonnels":
                    CreateTargetsByPersonnels();
                    break;
                case "CreateTargetsBySubscriber":
                    CreateTargetsBySubscriber();
                    break;
            }
        }

        /// <summary>
        /// Offers accounts that are not yet account-level targets of this campaign; rows with a
        /// contact set don't count, so an account can be added even if one of its contacts is
        /// already a target. Virtual so the selection can be replaced.
        /// </summary>
        protected virtual IEnumerable<long> GetTargetsByAccounts()
        {
            var button = MessageBoxButton.OK;
            string filter = "NOT EXISTS (SELECT 1 FROM terpCampaignTargets WHERE CampaignTarget_Account_ID = Account_ID AND CampaignTarget_Project_ID = " + ID + " AND CampaignTarget_AccountContact_ID IS NULL)";
            long[] targetAccountIds = BrowseMultiSelect(Business.Constants.Accounts.Groups.Accounts.Guid, filter, "", ref button, null);
            // Any button other than OK from the browse dialog is treated as cancel, and yields
            // an empty list.
            if (button != MessageBoxButton.OK)
            {
                return Enumerable.Empty<long>();
            }
            return targetAccountIds;
        }

        private void CreateTargetsByAccounts()
        {
            var targetAccountIds = GetTargetsByAccounts();
            CreateTargets(targetAccountIds, CampaignTargetType.Account);
        }

        /// <summary>
        /// Offers contacts that are not yet targets of this campaign, returning an empty list
        /// unless the browse dialog ends with OK.
        /// </summary>
        protected virtual IEnumerable<long> GetTargetsByContacts()
        {
            var button = MessageBoxButton.OK;
            string filter = "NOT EXISTS (SELECT 1 FROM terpCampaignTargets WHERE CampaignTarget_AccountContact_ID = AccountContact_ID AND CampaignTarget_Project_ID = " + ID + ")";
            long[] targetContactIds = BrowseMultiSelect(Business.Constants.Accounts.Groups.Contacts.Guid, filter, "", ref button, null);
            if (button != MessageBoxButton.OK)
            {
                return Enumerable.Empty<long>();
            }
            return targetContactIds;
        }
        
        private void CreateTargetsByContacts()
        {
            var targetContactIds = GetTargetsByContacts();
            CreateTargets(targetContactIds, CampaignTargetType.AccountContact);
        }

        /// <summary>
        /// Offers employees that are not yet targets of this campaign; any button other than OK
        /// yields an empty list.
        /// </summary>
        protected virtual IEnumerable<long> GetTargetsByPersonnels()
        {
            var button = MessageBoxButton.OK;
            string filter = "NOT EXISTS (SELECT 1 FROM terpCampaignTargets WHERE CampaignTarget_Personnel_ID = Personnel_ID AND CampaignTarget_Project_ID = " + ID + ")";
            long[] targetPersonnelIds = BrowseMultiSelect(Business.Constants.Organization.Groups.Employees.Guid, filter, "", ref button, null);
            if (button != MessageBoxButton.OK)
            {
                return Enumerable.Empty<long>();
            }
            return targetPersonnelIds;
        }
        
        private void CreateTargetsByPersonnels()
        {
            var targetPersonnelIds = GetTargetsByPersonnels();
            CreateTargets(targetPersonnelIds, CampaignTargetType.Employee);
        }

        /// <summary>
        /// Offers campaign subscribers not yet linked to a target of this campaign; any button
        /// other than OK yields an empty list.
        /// </summary>
        protected virtual IEnumerable<long> GetTargetsBySubscriber()
        {
            var button = MessageBoxButton.OK;
            string filter = "NOT EXISTS (SELECT 1 FROM terpCampaignTargets WHERE CampaignSubscriber_ID = CampaignTarget_CampaignSubscriber_ID AND CampaignTarget_Project_ID = " + ID + ")";
            long[] targetAccountIds = BrowseMultiSelect(Business.Constants.Projects.Objects.CampaignSubscriber.Guid, filter, "", ref button, null);
            if (button != MessageBoxButton.OK)
            {
                return Enumerable.Empty<long>();
            }
            return targetAccountIds;
        }

        private void CreateTargetsBySubscriber()
        {
            var subscriberIds = GetTargetsBySubscriber();
            CreateTargets(subscriberIds, CampaignTargetType.CampaignSubscriber);
        }

        /// <summary>
        /// An empty selection returns before the service is requested, so cancelling the browse
        /// dialog never forces a save. Service progress drives the status bar. Hourglass and
        /// progress are reset in finally even when the service throws, and the information message
        /// appears only after success.
        /// </summary>
        private void CreateTargets(IEnumerable<long> targetItems, CampaignTargetType targetType)
        {
            if (!targetItems.Any())
            {
                return;
            }

            var targetCreationService = GetTargetCreationService();
            Action<ProgressEventArgs> progressHandler = e => UpdateProgressBar(e.UpperBound, e.Current);

            try
            {
                Application.Hourglass();
                Application.StatusProgressVisible = true;

                // Passes this campaign ID, 0 as the second argument, the target type and the
                // selected IDs to the service.
                targetCreationService.CreateTargets(ID, 0, targetType, targetItems, progressHandler);
            }
            finally
            {
                Application.StatusProgressVisible = false;
                Application.EndHourglass();
            }
            ShowInformation("CampaignTargetOperationScheduled", "Prime");
        }
        
        /// <summary>
        /// Runs through BeginInvoke after the user confirms. The dependency check sits inside the
        /// try, so the hourglass is reset when it throws. A LocalizableException is shown through
        /// the interactive handler and then rethrown, and the success message is skipped.
        /// </summary>
        private void DeleteTargets(IEnumerable<long> targetIds)
        {
            if (!targetIds.Any())
            {
                return;
            }

            var targetCreationService = GetTargetCreationService();
            Action<ProgressEventArgs> progressHandler = e => UpdateProgressBar(e.UpperBound, e.Current);

            try
            {
                Application.Hourglass();
                Application.StatusProgressVisible = true;

                AssertTargetsCanBeDeleted( targetIds);

                targetCreationService.DeleteTargets(targetIds, progressHandler);
            }
            catch (LocalizableException ex)
            {
                GetInteractive<IInteractive>().OnException(ex);
                throw;
            }
            finally
            {
                Application.StatusProgressVisible = false;
                Application.EndHourglass();
            }
            ShowInformation("CampaignTargetOperationScheduled", "Prime");
        }

        /// <summary>
        /// Looks for the first listed target that has any activity or document linked through its
        /// ProjectAccount_ID. COALESCE picks the contact, else the account, else the employee ID,
        /// and the message names that item. Example: for targets 10 and 11, where only 11 has an
        /// activity, the query returns 11's row and deletion is refused for all of them.
        /// </summary>
        private void AssertTargetsCanBeDeleted(IEnumerable<long> targetIds)
        {
            var dependenciesSql = $@"SELECT TOP 1 CampaignTarget_ID, 
COALESCE(CampaignTarget_AccountContact_ID, CampaignTarget_Account_ID, CampaignTarget_Personnel_ID) As TargetItem_Id
FROM terpCampaignTargets
LEFT JOIN terpActivities ON Activity_ProjectAccount_ID = CampaignTarget_ID
LEFT JOIN terpDocuments ON Document_ProjectAccount_ID = CampaignTarget_ID
WHERE NOT (Activity_ID IS NULL AND Document_ID IS NULL)
AND CampaignTarget_ID IN ({string.Join(",", targetIds)})";
            var dependenciesTable = Portal.GetTableNoCacheUpdate(dependenciesSql);
            if (dependenciesTable.RowCount > 0)
            {
                var campaignTargetItemId = dependenciesTable.GetValueAsInt64(0, "TargetItem_Id");
                var exception = new LocalizableException("CampaignTargetCanNotBeDeleted", "Campaign target [{targetId:medium}] can not be deleted because it have objects generated");
                exception.LocalizableMessage.SetId("targetId", campaignTargetItemId);
                throw exception;
            }
        }

        /// <summary>
        /// Decodes the menu key into a selector ID and business object ID, and returns when the key
        /// does not parse (ID 0). The selector's business object GUID then chooses the action name;
        /// a GUID not listed leaves action null and nothing is queued.
        /// </summary>
        private void GenerateItems(string Key)
        {
            var item = GenerationMenu.GetTemplateSelectorUniqueId(Key);
            if (item.Id == 0)
            {
                return;
            }
            var TGAccounts = (TreeGrid)Host["TGAccounts"];
            var selectedTargetIds = TGAccounts.GetSelectedIDs();

            string action = null;
            DateTime? scheduledDateTime = null;
            int? delaySeconds = null;
            switch (Portal.GetItemGUIDbyID(item.Boid))
            {
                case "4ee4a6b2-b419-4e94-85c0-210d7c367d40":
                    // Every selected target must have an EmailAddress in the grid's own table; the
                    // first empty one shows a message and stops before anything is queued.
                    foreach (long targetId in selectedTargetIds)
                    {
                        int rowIndex = TGAccounts.InnerTable.GetRowIndex(targetId, "CampaignTarget_ID");
                        if (string.IsNullOrEmpty(TGAccounts.InnerTable.GetValueAsString(rowIndex, "EmailAddress")))
                        {
                            ShowInformation("InvokeCampaignActionEmailMissing", "Prime", true);
                            return;
                        }
                    }
                    // With the registry switch on, a modal view asks for a start time and delay
                    // (defaults now and 2, at most 600). scheduledDateTime stays null unless the
                    // view invokes Action, and null is treated as cancel.
                    if(Business.Constants.Activities.Registry.UseThrottleGeneration.Value)
                    {
                        var startDelayView = ContainerFactory.GetItem<IStartDelayView>();
                        var startDelayViewModel = new StartDelayViewModel
                        {
                            Layout = new StartDelayViewModelLayout
                            {
                                Title = Portal.Translation.GetTranslationText("GenerationParameters"),
                                BackColor = Host.Container.Backcolor,
                                OkCaption = Portal.Translation.GetTranslationText("OK"),
                                CancelCaption = Portal.Translation.GetTranslationText("Cancel"),
                                StartCaption = Portal.Translation.GetTranslationText("StartGeneration"),
                                DelayCaption = Portal.Translation.GetTranslationText("DelayGeneration"),
                                MaxDelay = 600   // 10 minutes
                            },
                            Item = new StartDelayViewModelItem
                            {
                                Start = System.DateTime.Now,
                                Delay = 2
                            },
                            Action = result =>
                            {
                                scheduledDateTime = result.Start;
                                delaySeconds = result.Delay;
                            }
                        };
                        startDelayView.Init(startDelayViewModel);
                        startDelayView.ShowModal();
                        if (!scheduledDateTime.HasValue)
                        {
                            return;
                        }
                    }
                    action = "GenerateEmails";
                    break;
                case "856ead91-d193-4b17-84af-c4c1a2d47c62":
                    action = "GenerateDocs";
                    break;
                case "b98370f2-107e-4d80-a866-9d86a7920385":
                case "d2a726d7-2133-487a-b253-684a5c3e250e":
                    action = "GenerateTasks";
                    break;
                case "eba1218d-4d90-4c36-a618-c48d89f997ae":
                case "5c75f8e5-04d9-4a68-8e5a-54c28c94dc68":
                    action = "GenerateCalls";
                    break;
                case "649d03a2-cd49-421f-a9d2-936666222080":
                    action = "GenerateSms";
                    break;
            }
            if (string.IsNullOrEmpty(action))
            {
                return;
            }
            // Trace: with 5 selected targets, count starts at 5, the guard keeps it, one batch of
            // 5 is queued and start becomes 5, ending the loop; with no selection the loop body
            // never runs and no job is queued.
            int start = 0;
            int count = selectedTargetIds.Length;
            while (start < selectedTargetIds.Length)
            {
                if (count > selectedTargetIds.Length - start)
                {
                    count = (selectedTargetIds.Length - start);
                }
                var subselectedTargetIds = new long[count];
                Array.Copy(selectedTargetIds, start, subselectedTargetIds, 0, count);
                // Each batch is queued as one "CampaignGenerate" job with a fresh ExtKey. Its
                // parameters carry the campaign, the scheduling user, the comma-joined target IDs,
                // the selector and the action. DelaySeconds is added only when the throttle dialog
                // set it, and ScheduledDateTime is null without that dialog.
                using (var dbs = Portal.CreateTransactionalDBScript())
                {
                    var parameters =
                        new System.Collections.Specialized.NameValueCollection
                        {
                            ["CampaignID"] = ID.ToString(),
                            ["ScheduledByUserID"] = Portal.User.ID.ToString(),
                            ["TargetsIDs"] = TextConverter.Join(subselectedTargetIds, ","),
                            ["TemplateSelectorID"] = item.Id.ToString(),
                            ["Action"] = action
                        };
                    if (delaySeconds.HasValue)
                    {
                        parameters["DelaySeconds"] = delaySeconds.Value.ToString();
                    }

                    OblaTec.BW2Browser.JobEngine.JobEngine.AddJobForItemToDBScript(
                        new AddJobInfo(parameters)
                        {
                            Script = dbs,
                            Code = "CampaignGenerate",
                            ExtKey = System.Guid.NewGuid().ToString(),
                            ScheduledDateTime = scheduledDateTime
                        });

                    // Executes the transactional script that contains the job record; the
                    // generation itself is not done in this method.
                    dbs.Execute();
                }

                start += count;
            }

            ShowInformation("CampaignGenerationRunsInBackground", "Prime");
        }

        /// <summary>
        /// Users without the workflow role get a security exception before anything else. For a
        /// parsed workflow key, one workflow instance is created per selected target row, each
        /// receiving its row ID as "ProjectAccountId"; a key that does not parse does nothing.
        /// </summary>
        private void StartWorkflow(string Key)
        {
            if (!Portal.User.IsInRole(Nortavex.Business.Constants.Security.Roles.Workflows.Guid))
            {
                throw new BW2SecurityException("No workflow permission");
            }
            var workflow = GenerationMenu.GetWorkflowUniqueId(Key);

            if (workflow.Id != 0)
            {
                var TGAccounts = (TreeGrid)Host["TGAccounts"];
                var selectedAccountIds = TGAccounts.GetSelectedIDs();

                foreach (long projectAccountId in selectedAccountIds)
                {
                    var parameters = new Dictionary<string, object> { { "ProjectAccountId", projectAccountId } };
                    WorkflowCreator.CurrentInstance.CreateWorkflowInstance(workflow.Id, parameters, this, null, null, null, true);
                }
            }
        }

        /// <summary>
        /// For LoadingDefinition, the dashboard XML is read from a fixed dashboard item, which is
        /// closed in finally even on failure. For RefreshingData, a filter object restricts the
        /// dashboard's campaign query to this campaign's ID.
        /// </summary>
        private void HandleStatisticsDashboardEvents(ControlEventArg e)
        {
            if (e is DashboardControl.LoadingDefinition)
            {
                var dashboardDefinitionItem = OpenItem("97644f7d-7d9c-4c86-98e4-f5b56a0aef08", BusinessItem.OpenStyle.Normal);
                try
                {
                    string definitionXml = dashboardDefinitionItem.Properties["Dashboard_DefinitionXML"].ValueAsString;
                    ((DashboardControl.LoadingDefinition)e).DefinitionXml = definitionXml;
                    e.Handled = true;
                }
                finally
                {
                    dashboardDefinitionItem.Close();
                }
            }
            else if(e is DashboardControl.RefreshingData)
            {
                ((DashboardControl.RefreshingData)e).Filters = new StatisticsDashboardQueryDefinitionFilters(ID);
            }
        }

        /// <summary>
        /// The budget data object is created once with the campaign's currency conversion data.
        /// Every call re-enables loading of services, sales and purchase amounts and starts a new
        /// asynchronous load.
        /// </summary>
        protected override void LoadBudget()
        {
            if (m_BudgetInfo == null)
            {
                m_BudgetInfo = new ProjectBudgetData(ID, Portal);
                m_BudgetInfo.SetCurrencyConversionData(CurrencyId, CompanyId, Properties["Project_CurrencyRate"].ValueAsDecimal, Properties["Project_Input_CurrencyRate"].ValueAsDecimal);
            }
            m_BudgetInfo.ServicesShouldBeLoaded = true;
            m_BudgetInfo.SalesAmountsShouldBeLoaded = true;
            m_BudgetInfo.PurchaseAmountsShouldBeLoaded = true;
            m_BudgetInfo.LoadAsync();
        }

        /// <summary>
        /// Requires a saved campaign. It browses one item of a fixed object type; when the dialog
        /// is not cancelled and an ID was chosen, it opens that definition, creates a copy tied to
        /// this campaign's ID, and closes it in finally.
        /// </summary>
        private void CopyWorkflowDefinition()
        {
            if (!EnsureObjectIsSaved())
            {
                return;
            }

            var button = MessageBoxButton.OK;
            long workflowDefinitionId = Browse("16c47f04-a742-44b1-935f-e0f0af209dab", "", "", "", true, ref button);
            if (button != MessageBoxButton.Cancel && workflowDefinitionId != 0)
            {
                var item = OpenItem(workflowDefinitionId);
                try
                {
                    ((WorkflowDefinition)item).CreateCopy(ID);
                }
                finally
                {
                    item.Close();
                }
            }
        }

        /// <summary>
        /// Same flow as CopyWorkflowDefinition for activity template selectors: the picked selector
        /// is copied onto this campaign's ID and then closed if still open.
        /// </summary>
        private void CopyActivityTemplateSelector()
        {
            if (!EnsureObjectIsSaved())
            {
                return;
            }

            var button = MessageBoxButton.OK;
            long templateSelectorId = Browse("c07ee693-abdb-459d-bb8c-17cefbf79e32", "", "", "", true, ref button);
            if (button != MessageBoxButton.Cancel && templateSelectorId != 0)
            {
                var item = OpenItem(templateSelectorId, BusinessItem.OpenStyle.Normal);
                try
                {
                    ((TemplateSelector)item).CreateCopy(ID);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(item);
                }
            }
        }

        /// <summary>
        /// Shared action over the selected campaign IDs. Nothing happens with no IDs or when the
        /// wizard is not confirmed. The calling item is closed if it is a Campaign before each
        /// campaign is reopened for write, converted and closed. An exception stops the loop, while
        /// campaigns already processed keep their own executed scripts.
        /// </summary>
        [CallableAction(CallableActionMode.SharedAction)]
        public static void ChangeSubscriptionConfirmationType(ActionCallerInfo aci)
        {
            if (aci.RelatedItemIDRange.Length == 0)
            {
                return;
            }
            var item = aci.GetCallingBusinessItem();
            var wizard = (ConvertToNewsletterWizard)item.CreateItem(Business.Constants.Projects.Objects.ConvertToNewsletterWizard.Guid);
            if (wizard.ShowDialog() != BusinessItem.BW2DialogResult.OK)
            {
                return;
            }

            var conversionParameters = wizard.ConversionParameters;
            var portal = item.Portal;
            if (item is Campaign)
            {
                item.Close();
            }

            foreach (var itemId in aci.RelatedItemIDRange)
            {
                var campaign = portal.OpenTypedItem<Campaign>(itemId, Business.Constants.Projects.Objects.Campaign.Id, BusinessItem.OpenStyle.OpenForWrite);
                try
                {
                    campaign.ChangeSubscriptionConfirmationType(conversionParameters);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(campaign);
                }
            }
        }

        /// <summary>
        /// Converts a non-newsletter campaign; newsletters throw. The force flag lets OnBeforeSave
        /// accept the change despite existing targets. Setting the flag to true triggers
        /// OnPropertyChanged, which leaves the type alone, so the type set next sticks. Target
        /// updates and the campaign save are queued in one transactional script and executed
        /// together.
        /// </summary>
        private void ChangeSubscriptionConfirmationType(ConvertToNewsletterParameters conversionParameters)
        {
            if (IsNewsletter)
            {
                throw new InvalidOperationException("Subscription confirmation can not be changed for newsletter campaigns");
            }

            ForceSubscriptionTypeChange = true;
            Properties["Project_IsNewsletter"].ManagedValue = true;
            Properties["Project_CampaignSubscriptionType"].ManagedValue = (int)conversionParameters.campaignSubscriptionType;
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                ChangeCampaignTargetsSubscriptionConfirmationType(dbs, conversionParameters);
                SaveAndCloseToDBScript(dbs);
                dbs.Execute();
            }
        }

        /// <summary>
        /// Reads all target IDs of this campaign first, then opens each target, applies the
        /// conversion parameters, queues its save into the shared script, and closes it in finally.
        /// </summary>
        private void ChangeCampaignTargetsSubscriptionConfirmationType(DBScript dbs, ConvertToNewsletterParameters conversionParameters)
        {
            var campaignTargetIds = dbs.Portal
                .GetTableNoCacheUpdate(
                    $@"SELECT CampaignTarget_ID
FROM terpCampaignTargets
WHERE CampaignTarget_Project_ID = {ID}")
                .GetTableRows()
                .Select(r => r.AsInt64("CampaignTarget_ID"))
                .ToList();

            foreach (var targetId in campaignTargetIds)
            {
                var campaignTarget = OpenTypedItem<CampaignTarget>(targetId, Business.Constants.Projects.Objects.CampaignTarget.Id);

                try
                { 
                    campaignTarget.ChangeCampaignTargetSubscriptionConfirmationType(conversionParameters);
                    campaignTarget.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(campaignTarget);
                }
            }
        }
        
        /// <summary>
        /// Builds the targets grid's action menu from the template selectors and workflow
        /// definitions linked to the campaign. The IDs are encoded in the menu keys so that
        /// OnMenuItemClick can decode them with the static helpers below.
        /// </summary>
        private class GenerationMenu
        {
            /// <summary>
            /// Null until LoadTemplateSelectorInfo runs, then kept for the life of this instance.
            /// </summary>
            private List<(long templateSelectorId, long boId, string caption)> m_SelectorInfos;
            private List<(long workflowDefinitionId, string caption)> m_WorkflowInfos;
            private BusinessItem m_biCampaign;

            public GenerationMenu(Campaign biCampaign)
            {
                m_biCampaign = biCampaign;
            }

            /// <summary>
            /// Loads the lists once, then clears and refills the campaign's shared
            /// "CampaignActions" menu. Selector entries come first, keyed
            /// "Action_&lt;selectorId&gt;_&lt;boId&gt;"; selector 12 of object 345 gives
            /// "Action_12_345". A separator appears only when both lists are non-empty, then
            /// workflow entries keyed "Workflow_&lt;id&gt;". Those children are returned in a new
            /// menu bar.
            /// </summary>
            public MenuBar FillActionMenu()
            {
                LoadTemplateSelectorInfo();

                MenuItem miActions = m_biCampaign.Menus["CampaignActions"];
                miActions.Clear();

                foreach (var si in m_SelectorInfos)
                {
                    miActions.Add($"Action_{si.templateSelectorId}_{si.boId}",
                            string.Empty,
                            m_biCampaign.Portal.ConfigurationInfo.BusinessObjectInfos[si.boId].PictureKey)
                        .CurrentCaption = m_biCampaign.GetCaptionByKey("Generate") + ": " + si.caption;
                }

                if (m_SelectorInfos.Count > 0 && m_WorkflowInfos.Count > 0)
                {
                    miActions.AddSeparator();
                }

                foreach (var si in m_WorkflowInfos)
                {
                    miActions.Add($"Workflow_{si.workflowDefinitionId}",
                            string.Empty,
                            m_biCampaign.Portal.ConfigurationInfo.BusinessObjectInfos[Business.Constants.Common.Objects.WorkflowDefinition.Guid].PictureKey)
                        .CurrentCaption = m_biCampaign.GetCaptionByKey("Execute") + ": " + si.caption;
                }

                var result = new MenuBar();
                result.Add(miActions.GetChildren());
                return result;
            }

            /// <summary>
            /// Runs both selects in one script. Selectors are linked to the campaign through
            /// selector item rows and ordered by name. The workflow select is added only for users
            /// in the workflow role; a table that is absent yields an empty list rather than null.
            /// </summary>
            private void LoadTemplateSelectorInfo()
            {
                if (m_SelectorInfos != null)
                {
                    return;
                }

                using (var SQL = m_biCampaign.Portal.CreateDBScript())
                {
                    var sqlTemplates = $@"SELECT ActivityTemplateSelector_ID, ActivityTemplateSelector_Name, ActivityTemplateSelector_BusinessObject_ID
FROM terpActivityTemplatesSelectors
JOIN terpActivityTemplatesSelectorsItems ON ActivityTemplateSelector_ID = ActivityTemplateSelectorItem_ActivityTemplateSelector_ID
WHERE ActivityTemplateSelectorItem_Item_ID = {m_biCampaign.ID}
ORDER BY ActivityTemplateSelector_Name";

                    SQL.AddSelect("activitytemplates", sqlTemplates);

                    if (m_biCampaign.Portal.User.IsInRole(Business.Constants.Security.Roles.Workflows.Guid))
                    {
                        var sqlWorkflows = m_biCampaign.ReplaceSQL("[{SQLTemplate.Workflows.SelectWorkflowDefinitions}] WHERE WorkflowDefinitionItem_Item_ID = [{Item_ID}]", true, null, false);
                        SQL.AddSelect("workflows", sqlWorkflows);
                    }


                    var result = SQL.Execute();

                    m_SelectorInfos = result.GetTable("activitytemplates")
                        ?.GetTableRows()
                        .Select(r =>
                            ValueTuple.Create(
                                r.AsInt64("ActivityTemplateSelector_ID"),
                                r.AsInt64("ActivityTemplateSelector_BusinessObject_ID"),
                                r.AsString("ActivityTemplateSelector_Name")))
                        .ToList() ?? new List<(long, long, string)>();

                    m_WorkflowInfos = result.GetTable("workflows")
                        ?.GetTableRows()
                        .Select(r =>
                            ValueTuple.Create(
                                r.AsInt64("WorkflowDefinition_ID"),
                                r.AsString("WorkflowDefinition_Name")))
                        .ToList() ?? new List<(long, string)>();
                }
            }

            /// <summary>
            /// Prefix test used by OnMenuItemClick; null and empty keys never match.
            /// </summary>
            public static bool DoesActionKeyMatchTemplate(string key) => !string.IsNullOrEmpty(key) && key.StartsWith("Action_");

            /// <summary>
            /// Prefix test used by OnMenuItemClick; null and empty keys never match.
            /// </summary>
            public static bool DoesActionKeyMatchWorkflow(string key) => !string.IsNullOrEmpty(key) && key.StartsWith("Workflow_");

            /// <summary>
            /// Example: "Action_12_345" splits into three parts and yields (12, 345). Any other
            /// shape returns ItemUniqueId.Empty, whose ID GenerateItems treats as 0, and
            /// non-numeric parts make Convert throw.
            /// </summary>
            public static ItemUniqueId GetTemplateSelectorUniqueId(string key)
            {
                var keyParts = key.Split('_');
                if (keyParts.Length == 3 && string.Compare("Action", keyParts[0]) == 0)
                {
                    var selectorId = Convert.ToInt64(keyParts[1]);
                    var selectorBoId = Convert.ToInt64(keyParts[2]);
                    return new ItemUniqueId(selectorId, selectorBoId);
                }
                return ItemUniqueId.Empty;
            }

            /// <summary>
            /// Example: "Workflow_7" yields ID 7 with the workflow definition object ID; any other
            /// shape returns ItemUniqueId.Empty.
            /// </summary>
            public static ItemUniqueId GetWorkflowUniqueId(string key)
            {
                var keyParts = key.Split('_');
                if (keyParts.Length == 2 && string.Compare("Workflow", keyParts[0]) == 0)
                {
                    var workflowDefinitionId = Convert.ToInt64(keyParts[1]);
                    return new ItemUniqueId(workflowDefinitionId, Business.Constants.Common.Objects.WorkflowDefinition.Id);
                }
                return ItemUniqueId.Empty;
            }
        }

        /// <summary>
        /// Dashboard filter provider for one campaign. Only the "DSCampaign*:Project_ID" key gets a
        /// condition, "Project_ID = &lt;campaign id&gt;"; every other key and the selected-filters
        /// list return null.
        /// </summary>
        private class StatisticsDashboardQueryDefinitionFilters : QueryDefinition.IFilters
        {
            private long m_CampaignId;

            public StatisticsDashboardQueryDefinitionFilters(long campaignId)
            {
                m_CampaignId = campaignId;
            }

            public IEnumerable<SimpleSQLFilter> GetSelectedFilters()
            {
                return null;
            }

            public string GetSelectedFiltersSQL(string filterKey)
            {
                if (string.CompareOrdinal(filterKey, "DSCampaign*:Project_ID") == 0)
                {
                    return "Project_ID = " + m_CampaignId;
                }
                return null;
            }
        }

    }
}
