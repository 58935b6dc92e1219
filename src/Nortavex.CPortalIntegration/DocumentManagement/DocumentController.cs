/*
 * Drives the form for one document item in the browser portal. It wraps a DocumentModel, builds
 * the form host, fills the toolbar with the model's commands and object actions, and routes grid,
 * toolbar and menu events back to model operations. ShowForm marshals ShowItem onto the
 * application thread. ShowItem loads the document and its commands before it creates the form,
 * layout, toolbars and handlers, and OnLayout runs only after the host is shown. Host, isHiding
 * and the PropertyChanged subscription are shared state: ShowItem sets them, Hide clears them, and
 * the interface Close checks isHiding so it does not close a form that is already hiding. Many
 * model tasks are waited on synchronously inside UI event handlers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using static Nortavex.Business.Constants.Common;
using Nortavex.CPortalIntegration.DocumentManagement.Commands;
using Nortavex.ObjectModel;
using Common = Nortavex.Business.Constants.Common;
using Control = OblaTec.BW2Browser.Forms.Control;
using Style = OblaTec.BW2Browser.Forms.Style;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    /// <summary>
    /// Serves as the form host's data provider and as the host for the model's commands; every data
    /// change goes through the private model.
    /// </summary>
    public class DocumentController : IControlDataProvider, IModelHost
    {
        private readonly DocumentModel model;
        /// <summary>
        /// Resolved from the container when the object is built; it is used only to add extra
        /// toolbar items to the identifiers and relations grids.
        /// </summary>
        private readonly IAdditionalRelationController additionalRelationController = ContainerFactory.GetItem<IAdditionalRelationController>();
        private readonly SecurityManageController securityManageController;
        private readonly ObjectActions objectActions;
        /// <summary>
        /// Set by Hide and by the interface Close, and reset by ShowItem; once hiding has begun,
        /// the interface Close returns early.
        /// </summary>
        private bool isHiding;

        /// <summary>
        /// The model is created first because ObjectActions needs its business item. No form exists
        /// until ShowForm is called.
        /// </summary>
        public DocumentController(Portal portal, long id)
        {
            this.Portal = portal;
            this.model = new DocumentModel(portal, id);
            this.objectActions = new ObjectActions(this.model.BusinessItem);
            // Every object action chosen by the user is executed as the command whose key matches
            // the action key.
            this.objectActions.ActionInvoked += this.ObjectActions_ActionInvoked;
            this.Menus = new Menus(this, true);
            this.securityManageController = new SecurityManageController(portal);
        }

        public long ID => this.model.Id;

        public Portal Portal { get; }

        public FormHost Host { get; private set; }

        public IUserSetting UserSettings => this.model.UserSetting;

        public Menus Menus { get; private set; }

        public bool IsClosed => this.model.BusinessItem.IsClosed;

        /// <summary>
        /// A document that has not been saved has id 0; relation menu clicks are ignored in that
        /// state.
        /// </summary>
        public bool IsNew => this.model.Id == 0;

        public bool ReadOnly => this.model.BusinessItem.ReadOnly;

        public bool Enabled => true;

        /// <summary>
        /// Becomes false after Hide, because Hide sets Host to null.
        /// </summary>
        public bool Visible => this.Host != null && this.Host.Visible;

        public Style CurrentStyle => this.Portal.Application.CurrentStyle;

        public ActionCallerInfo ActionCallerInfo { get; set; }

        public string PictureKey => this.model.BusinessItem.PictureKey;

        public ItemUniqueId UniqueId => this.model.UniqueId;

        public BusinessProperties Properties => this.model.BusinessItem.Properties;

        /// <summary>
        /// Dispatches control events by sender name: the identifiers, relations and security grids
        /// each get their own handling, and the first check runs for any tree grid.
        /// </summary>
        private void Host_ControlEvent(Control sender, ControlEventArg e)
        {
            // For any tree grid whose table is loaded, a data refresh updates the page count
            // before the name-specific handling.
            if (sender is TreeGrid && e is TreeGrid.RefreshingData && (sender as TreeGrid).InnerTable != null)
            {
                this.Host.UpdatePageCountIfPageContainsOneControl(sender, e);
            }

            if (sender.Name == "TGDocumentIdentifiers")
            {
                var tg = sender as TreeGrid;
                // Before the grid shows refreshed rows, FullTranslate is given the link ID and
                // BOID column names plus the Runtime_DisplayName column.
                if (string.Equals(e.Name, "RefreshingData", StringComparison.CurrentCultureIgnoreCase))
                {
                    (e as TreeGrid.RefreshingData).Table.FullTranslate(this.Portal, "DocumentLink_Item_ID", "DocumentLink_Item_BOID", "Runtime_DisplayName", "Long");
                }

                if (string.Equals(e.Name, "MenuItemsRefreshed", StringComparison.CurrentCultureIgnoreCase))
                {
                    additionalRelationController.AddAdditionalToolbarItems(tg, Relations.IdentifiersBOGuids, false);
                }

                if (string.Equals(e.Name, "MenuItem.DeleteItem", StringComparison.CurrentCultureIgnoreCase))
                {
                    // Collects the link item ID of each selected row; DeleteTagItem takes int IDs,
                    // so each 64-bit value is narrowed with a cast.
                    var itemIds = tg.GetSelectedRowIndexes().Select(item => tg.InnerTable.GetValueAsInt64(item, "DocumentLink_Item_ID")).ToArray();
                    this.model.DeleteTagItem(itemIds.Select(c => (int)c).ToArray()).ConfigureAwait(false).GetAwaiter().GetResult();
                    // Marking the event handled tells the host that this code has already
                    // performed the delete.
                    e.Handled = true;
                }
            }
            else if (sender.Name == "TreeGridRelations")
            {
                var tg = sender as TreeGrid;
                if (string.Equals(e.Name, "RefreshingData", StringComparison.CurrentCultureIgnoreCase))
                {
                    (e as TreeGrid.RefreshingData).Table.FullTranslate(this.Portal, "DocumentLink_Item_ID", "DocumentLink_Item_BOID", "Runtime_DisplayName", "Long");
                }

                if (string.Equals(e.Name, "MenuItemsRefreshed", StringComparison.CurrentCultureIgnoreCase))
                {
                    additionalRelationController.AddAdditionalToolbarItems(tg, Relations.AdditionalRelationGuidsWithRegistryValue, false);
                }

                if (string.Equals(e.Name, "MenuItem.DeleteItem", StringComparison.CurrentCultureIgnoreCase))
                {
                    var deleteItems = tg.GetSelectedRowIndexes().Select(item => tg.InnerTable.GetValueAsInt64(item, "DocumentLink_Item_ID")).ToArray();
                    this.model.RemoveDocumentLinksAsync(deleteItems).ConfigureAwait(false).GetAwaiter().GetResult();
                    // Refreshes the grid so it drops the rows whose links the model just removed.
                    tg.Refresh();
                    e.Handled = true;
                }
            }
            else if (sender.Name == "TGSecurity")
            {
                var tg = sender as TreeGrid;
                if (string.Equals(e.Name, "MenuItemsRefreshed", StringComparison.CurrentCultureIgnoreCase))
                {
                    // Each time the menu is rebuilt, the delete button gets a security-specific
                    // translated tooltip.
                    tg.MenuItem.get_Item("DeleteItem").CurrentToolTipText = this.Portal.Translation.GetTranslationText("DeleteSecurityItem");
                }
                else if (string.Equals(e.Name, "MenuItem.DeleteItem", StringComparison.CurrentCultureIgnoreCase))
                {
                    // Only the current row is removed; it is identified by its
                    // ItemSecuritySetting_Item_ID.
                    var selectedRowId = tg.InnerTable.GetValueAsInt64(tg.InnerTable.CurrentRowIndex, "ItemSecuritySetting_Item_ID");
                    this.model.RemoveSecuritySettings(selectedRowId).ConfigureAwait(false).GetAwaiter().GetResult();
                }

                // Replaces the cell editor with the model's shared edit property, seeded with the
                // cell's current boolean value.
                if (e is TreeGrid.BeforeEditCell editE)
                {
                    editE.EditProperty = this.model.EditSecurityItemProperty;
                    editE.EditProperty.Value = tg.InnerTable.GetValueAsBoolean(editE.RowIndex, editE.ColumnName);
                    editE.Handled = true;
                }
                else if (e is TreeGrid.BeforeStopEdit beforeStopEdit)
                {
                    // The value is read before EditProperty is cleared, because afterwards it can
                    // no longer be read from the event. It is then saved under the row's setting
                    // ID and the edited column's name.
                    var newValue = beforeStopEdit.EditProperty.ValueAsBoolean;
                    beforeStopEdit.EditProperty = null;
                    beforeStopEdit.Handled = true;
                    this.model.UpdateSecurityItem(tg.InnerTable.GetValueAsInt64(beforeStopEdit.RowIndex, "ItemSecuritySetting_Item_ID"), tg.InnerTable.Columns.get_Column(beforeStopEdit.ColumnIndex).Name, newValue).ConfigureAwait(false).GetAwaiter().GetResult();
                }
            }
        }

        /// <summary>
        /// Returns at once if a host already exists, so repeated calls do not open a second form.
        /// The form is built on the application thread, with false passed as restHidden.
        /// </summary>
        public void ShowForm(bool restHidden)
        {
            if (Host != null)
            {
                return;
            }

            this.Portal.Application.Invoke(new ShowItemFormDelegate(this.ShowItem), new object[] { false });
        }

        /// <summary>
        /// The order matters: the document and commands load first, the layout is applied before
        /// toolbar items are added, and OnLayout runs only after the form is shown.
        /// </summary>
        private async Task ShowItem(bool restHidden)
        {
            // The business item and command list must be loaded before the form is created from
            // them.
            await this.model.LoadDocumentWithCommands(this);

            var form = new BW2Form(this, this.model.BusinessItem);
            this.Host = form.MainHost;
            this.isHiding = false;

            Host.ControlEvent += Host_ControlEvent;

            SetLayout();

            // Fills the Actions menu from the document business object's configured actions for
            // this id.
            ObjectActions.AddObjectActions(this, this.Portal.ConfigurationInfo.BusinessObjectInfos[DocumentModel.BusinessObjectGuid], this.model.Id, this.Menus["Actions"], new Dictionary<string, object>(), new ObjectActions.ObjectActionsRequestContext(), this.model.BusinessItem, this.objectActions);

            // The Actions button is added only when at least one object action exists.
            if (this.Menus["Actions"].GetChildren().Any())
            {
                var iconCell = Host.ToolBar.AddCell(true);
                var actionsMenuItem = Menus["Item"].AddMenuButton("ActionsMenuButton", "Actions", string.Empty);
                actionsMenuItem.OnClick += ActionsMenuItem_OnClick;

                Host.ToolBar.Add(actionsMenuItem, true, iconCell);
            }

            Host.ToolBar.Click += ToolBar_Click;
            // Removing the handler before adding it keeps a single subscription when ShowItem runs
            // again after Hide.
            this.Menus["Item"].OnClick -= this.OnMenuItemClickInternal;
            this.Menus["Item"].OnClick += this.OnMenuItemClickInternal;

            // Only commands flagged for the form toolbar appear there. Separator commands become
            // toolbar separators, and disabled commands are added but greyed out. Their keys come
            // back through ToolBar_Click to ExecuteCommand.
            foreach (var command in model.GetCommands())
            {
                if (command.VisibilityModes.HasFlag(CommandVisibilityModes.FormToolbar))
                {
                    if (command is Separator)
                    {
                        Host.ToolBar.AddSeparator();
                    }
                    else
                    {
                        Host.ToolBar.Add(command.Key, command.CaptionKey, command.PictureKey, command.Tooltip, true);
                        if (!command.Enabled)
                        {
                            this.Host.ToolBar[command.Key].Enabled = false;
                        }
                    }
                }
            }

            // Hide removes this subscription, so property changes stop reaching a form that no
            // longer exists.
            this.model.BusinessItem.PropertyChanged += this.BusinessItem_PropertyChanged;

            form.MainHost.ShowForm(false);
            // OnLayout looks up controls such as TGSecurity on the host, so it runs after the form
            // is shown.
            OnLayout();
        }

        private void OnLayout()
        {
            // Security toolbar actions can change settings only when the document is not
            // read-only.
            this.securityManageController.AddSecuritySettingsActionsToToolbar((TreeGrid)Host["TGSecurity"], Menus, !ReadOnly);
            ConfigureControlState();

            // Now add some status messages for info
            if (this.model.IsDeleted)
            {
                // If DeleteDate is null, the date part of the entry is empty.
                Host.AddHistoryEntry("DeleteText", $"{Portal.Translation.GetTranslationText("Deleted")}: {model.DeleteDate?.ToShortDateString()}, {Portal.Cache.GetItemTextMedium(model.DeletedByUserId)}");
            }

            if (this.model.IsArchived)
            {
                Host.AddHistoryEntry("DocumentArchivedInfo", Portal.Translation.GetTranslationText("ArchivedDocumentText"));
            }
        }

        /// <summary>
        /// Applies access rules. The security page is shown only for custom security. The security
        /// grid is disabled for attachments and for anyone but the owner. The private dimension
        /// input is disabled for attachments and for users who are neither owner nor admin.
        /// Example: an admin who is not the owner cannot edit the security grid but can still
        /// change the private dimension.
        /// </summary>
        private void ConfigureControlState()
        {
            ((OblaTec.BW2Browser.Forms.Container)this.Host.get_ControlContainer("ContainerRelations")).Pages["pageSecurity"].Visible = this.model.HasCustomSecurity;
            if (this.model.BusinessItem.Properties["Document_IsAttachment"].ValueAsBoolean || this.model.OwnerUserId != Portal.User.ID)
            {
                this.Host["TGSecurity"].Enabled = false;
            }

            if (this.model.BusinessItem.Properties["Document_IsAttachment"].ValueAsBoolean || (this.model.OwnerUserId != Portal.User.ID && !Portal.User.IsAdmin))
            {
                this.Host.GetControls().OfType<InputControl>().FirstOrDefault(
                    c => string.Equals(c.PropertyName, "Document_Private_Dimension_ID", StringComparison.InvariantCultureIgnoreCase)).Enabled = false;
            }
        }

        /// <summary>
        /// Rebuilds the actions on every click so the popup reflects the current state.
        /// </summary>
        private void ActionsMenuItem_OnClick(MenuItem sender, MouseButtons Button)
        {
            var openMenuItem = sender as MenuButtonMenuItem;

            // Both the menu and objectActions are cleared before re-adding, so no entry appears
            // twice.
            this.Menus["Actions"].Clear();
            this.objectActions.Clear();

            ObjectActions.AddObjectActions(this, this.Portal.ConfigurationInfo.BusinessObjectInfos[DocumentModel.BusinessObjectGuid], this.model.Id, this.Menus["Actions"], new Dictionary<string, object>(), new ObjectActions.ObjectActionsRequestContext(), this, this.objectActions);
            openMenuItem.ShowPopUp(this.Menus["Actions"]);
        }

        private async void ObjectActions_ActionInvoked(ObjectActions.ObjectAction a)
        {
            await this.ExecuteCommand(a.Key);
        }

        /// <summary>
        /// Keeps the form in step with the business item: security page visibility, status bar and
        /// page counts.
        /// </summary>
        private void BusinessItem_PropertyChanged(BusinessProperty sender, object oldValue)
        {
            if (sender.Name == "Document_Private_Dimension_ID")
            {
                ((OblaTec.BW2Browser.Forms.Container)this.Host.get_ControlContainer("ContainerRelations")).Pages["pageSecurity"].Visible = this.model.HasCustomSecurity;
            }

            // Dates, priority and flag are shown in the status bar, so a change to any of them
            // redraws it.
            if (sender.Name == "Item_MutationDate" || sender.Name == "Item_CreationDate" || sender.Name.EndsWith("_Priority_Dimension_ID") || sender.Name.EndsWith("_Flag_Dimension_ID"))
            {
                Host.FillStatusBar();
            }

            // Page counts are updated only while the form is visible, since Host is null after
            // Hide.
            if (Visible)
            {
                this.Host.UpdatePageCountsByProperty(sender);
            }
        }

        /// <summary>
        /// A null sender is ignored. A key that matches no command simply returns inside
        /// ExecuteCommand.
        /// </summary>
        private async void ToolBar_Click(MenuItem sender, MouseButtons button)
        {
            if (sender == null)
            {
                return;
            }

            await this.ExecuteCommand(sender.Key);
        }

        /// <summary>
        /// Matches the key case-insensitively against the model's commands; an unknown key does
        /// nothing. SingleOrDefault throws if two commands share a key that differs only in case.
        /// The callbacks route progress and busy state to the application status bar.
        /// </summary>
        public async Task ExecuteCommand(string key)
        {
            var command = this.model.GetCommands().SingleOrDefault(x => string.Equals(x.Key, key, StringComparison.InvariantCultureIgnoreCase));
            if (command == null)
            {
                return;
            }

            var param = new CommandExecutionParameters
            {
                CancellationToken = System.Threading.CancellationToken.None,
                OnProgressChanged = this.ProgressChanged,
                OnLongTermActionStarted = this.LongTermActionStarted,
                OnLongTermActionFinished = this.LongTermActionFinished,
            };

            await command.Execute(param).ConfigureAwait(false);
        }

        /// <summary>
        /// Paired with LongTermActionFinished, which ends the hourglass and hides the progress bar
        /// again.
        /// </summary>
        private void LongTermActionStarted()
        {
            this.Portal.Application.Hourglass();
            this.Portal.Application.StatusProgressVisible = true;
        }

        private void LongTermActionFinished()
        {
            this.Portal.Application.EndHourglass();
            this.Portal.Application.StatusProgressVisible = false;
        }

        private void ProgressChanged(ProgressEventArgs args)
        {
            this.Portal.Application.StatusProgressPercent = args.Percent;
        }

        /// <summary>
        /// Loads the stored layout bytes for the document business object; an empty array leaves
        /// the form's default layout in place.
        /// </summary>
        private void SetLayout()
        {
            // Layout holen
            var layout = this.Portal.ConfigurationInfo.BusinessObjectInfos["d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8"].LoadLayout();
            if (layout.Length != 0)
            {
                using (var stream = new MemoryStream(layout))
                {
                    using (var reader = new BinaryReader(stream))
                    {
                        this.Host.SetLayout(reader);
                    }
                }
            }
        }

        public object[] GetSQLValues(params string[] Statements)
        {
            throw new NotImplementedException();
        }

        public bool ProvidesItemData(long id)
        {
            // Compares against the model id, so for an unsaved document only id 0 matches.
            return this.model?.Id == id;
        }

        public string ReplaceSQL(string s1, bool SQLConform = false, IDictionary FirstPlaceReplacements = null, bool UnresolvedAsException = false)
        {
            throw new NotImplementedException();
        }

        public void Show()
        {
            this.ShowForm(false);
        }

        /// <summary>
        /// Closes through the form's Invoke so the close runs on the form's own thread; a host must
        /// exist.
        /// </summary>
        public void Close()
        {
            this.Host.GetForm.Invoke(new Action(() => { this.Host.GetForm.Close(); }));
        }

        /// <summary>
        /// Reloads the document and its commands inside an interactive scope, so the command list
        /// is current before the key is executed.
        /// </summary>
        public async Task InvokeAction(string key)
        {
            await this.model.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i =>
                {
                    await this.model.LoadDocumentWithCommands(this);
                    await this.ExecuteCommand(key);
                }, null);
        }

        void IControlDataProvider.InvokeAction(string key)
        {
            // Marshals to the application thread. The async lambda in the delegate returns at its
            // first await, so this call does not wait for the action to finish.
            this.Portal.Application.Invoke(new MethodInvoker(async () => { await this.InvokeAction(key); }), null);
        }

        /// <summary>
        /// isHiding is set first so the interface Close ignores this form. Setting Host to null
        /// lets ShowForm build a new form later.
        /// </summary>
        public void Hide()
        {
            this.isHiding = true;
            this.Host.HideForm();
            this.model.BusinessItem.PropertyChanged -= this.BusinessItem_PropertyChanged;
            this.Host = null;
        }

        public void WriteUserSettings()
        {
            UserSettings?.Write();
        }

        /// <summary>
        /// Writes user settings once and marks the form as hiding before closing; later calls
        /// return true without doing anything.
        /// </summary>
        bool IControlDataProvider.Close()
        {
            if (isHiding)
            {
                return true;
            }

            WriteUserSettings();
            isHiding = true;
            Close();
            return true;
        }

        public void OnHide()
        {
        }

        public bool IconExists(string name)
        {
            return this.Portal.Images.Exists(name);
        }

        /// <summary>
        /// The comment count is loaded in the background, and its continuation updates the count
        /// after the status bar has already been built.
        /// </summary>
        public virtual void UpdateStatusBar(FormHost host)
        {
            host.AddStatusBarSeparator();
            host.AddCommentMenuItem();
            this.model.GetCommentCount().ContinueWith(c => { host.UpdateCountOfComments(c.Result); }).ConfigureAwait(false);

            host.AddStatusBarSeparator();
            host.AddFlagPropertyMenuItem();
            host.AddPriorityPropertyMenuItem();
        }

        public IReadOnlyList<ActionInfo> GetObjectActions()
        {
            return this.model.GetObjectActions(this);
        }

        /// <summary>
        /// Dispatches on the key prefix: "Create:" keys add relations and "Sec:" keys add security
        /// settings; any other key is ignored.
        /// </summary>
        public void OnMenuItemClickInternal(MenuItem sender, MouseButtons button)
        {
            if (sender.Key.StartsWith("Create:"))
            {
                ProcessRelationMenuItemClick(sender.Key, button);
            }
            else if (sender.Key.StartsWith("Sec:"))
            {
                ProcessSecurityMenuItemClick(sender.Key);
            }
        }

        /// <summary>
        /// Acts only on a left click of an editable, already saved document. Tag GUIDs add tags and
        /// registered additional relations add document links; any other GUID throws.
        /// </summary>
        private void ProcessRelationMenuItemClick(string key, MouseButtons button)
        {
            var prefix = "Create:";
            var prefixStartIndex = key.IndexOf(prefix, StringComparison.CurrentCultureIgnoreCase);
            if (button != MouseButtons.Left || this.ReadOnly || this.model.Id == 0)
            {
                return;
            }

            // Example: "Create:abc" gives index 0, so Substring(7) returns "abc"; for
            // "X.Create:abc" the index is 2, so the text from position 9 is returned, again "abc".
            var guid = ExtractGuid(key, prefix, prefixStartIndex);
            if ((guid == Business.Constants.Common.Objects.Tag.Guid) || (guid == Business.Constants.Common.Objects.PersonalTag.Guid))
            {
                var values = this.GetValueForManageRelationAction(guid, null);
                if (values != null)
                {
                    this.model.AddTagItem(values.Select(c => (int)c).ToArray()).ConfigureAwait(false).GetAwaiter().GetResult();
                }
            }
            else if (Relations.AdditionalRelationGuidsWithRegistryValue.Contains(guid))
            {
                var chosenButton = new MessageBoxButton();
                // The browse lists only items that are not yet linked to this document.
                var values = FetchItemIds(guid, ref chosenButton);

                // Links are added only when the browse is confirmed with OK.
                if (chosenButton == MessageBoxButton.OK)
                {
                    this.model.AddDocumentLinksAsync(values).ConfigureAwait(false).GetAwaiter().GetResult();
                }
            }
            else
            {
                throw new ArgumentException($"Сouldn't process menu item click. Guid: {guid}");
            }
        }

        private void ProcessSecurityMenuItemClick(string key)
        {
            const string prefix = "Sec:";
            // Example: "Sec:42" gives security id 42; text that is not a number makes
            // Convert.ToInt64 throw a FormatException.
            var securityId = Convert.ToInt64(key.Substring(prefix.Length));
            var values = this.securityManageController.GetNewSecurityValues(securityId, ID, model.BusinessItem);

            this.model.AddSecurityItems(values, securityId).ConfigureAwait(false).GetAwaiter().GetResult();
        }

        private string ExtractGuid(string key, string prefix, int prefixStartIndex)
        {
            return prefixStartIndex <= 0 ? key.Substring(prefix.Length) : key.Substring(prefixStartIndex + prefix.Length);
        }

        private long[] FetchItemIds(string guid, ref MessageBoxButton button)
        {
            // The NOT EXISTS clause hides items already linked to this document. The doubled
            // braces produce the literal token {IDFIELD} inside the brackets.
            return this.model.BusinessItem.BrowseMultiSelect(guid, $"NOT EXISTS (SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID={this.model.Id} AND DocumentLink_Item_ID = [{{IDFIELD}}])", string.Empty, ref button);
        }

        /// <summary>
        /// Loads the document with its commands before changing the property, and returns whatever
        /// InvokeChangeProperty reports.
        /// </summary>
        public async Task<bool> OnInvokeActionSetPropertyValue(string propName, object value)
        {
            await this.model.LoadDocumentWithCommands(this).ConfigureAwait(false);
            return this.model.InvokeChangeProperty(propName, value);
        }

        bool IControlDataProvider.OnInvokeActionSetPropertyValue(string propName, object value)
        {
            // Blocks the calling thread until the async version completes.
            return this.OnInvokeActionSetPropertyValue(propName, value).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Lets the user pick a value by browsing, optionally limited by the property's validation
        /// rule SQL. The browse starts at the current value, and a null value converts to 0. The
        /// value is overwritten even when the user cancels, but the method then returns false.
        /// </summary>
        public bool TryGetValueForSetPropertyValueAction(string propName, ref object value, bool existRestriction)
        {
            var prop = this.model.BusinessItem.Properties[propName];
            var rule = string.Empty;
            if (existRestriction)
            {
                rule = prop.GetValidationRuleSQL();
            }

            var button = new MessageBoxButton();
            value = this.model.BusinessItem.Browse(prop.BrowseGUID, Convert.ToInt64(prop.Value), rule, string.Empty, ref button);

            if (button == MessageBoxButton.Cancel)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// If no command has the key "Save", nothing happens.
        /// </summary>
        public async Task Save()
        {
            await this.ExecuteCommand(key: "Save").ConfigureAwait(false);
        }

        /// <summary>
        /// Relation GUIDs that are neither tags nor registered additional relations are ignored.
        /// </summary>
        public async Task OnAddRelationAction(string relationObjectGuid, long[] values)
        {
            if (relationObjectGuid == Business.Constants.Common.Objects.Tag.Guid || relationObjectGuid == Business.Constants.Common.Objects.PersonalTag.Guid)
            {
                await this.model.AddTagItem(values.Select(c => (int)c).ToArray()).ConfigureAwait(false);
            }
            else if (Relations.AdditionalRelationGuidsWithRegistryValue.Contains(relationObjectGuid))
            {
                await this.model.AddDocumentLinksAsync(values).ConfigureAwait(false);
            }
        }

        public async Task OnRemoveRelationAction(string relationObjectGuid, long[] values)
        {
            if (relationObjectGuid == Business.Constants.Common.Objects.Tag.Guid || relationObjectGuid == Business.Constants.Common.Objects.PersonalTag.Guid)
            {
                await this.model.DeleteTagItem(values.Select(c => (int)c).ToArray()).ConfigureAwait(false);
            }
            else if (Relations.AdditionalRelationGuidsWithRegistryValue.Contains(relationObjectGuid))
            {
                await this.model.RemoveDocumentLinksAsync(values).ConfigureAwait(false);
            }

            // Refreshes the relations grid only if a host and that control exist.
            this.Host?["TreeGridRelations"]?.Refresh();
        }

        /// <summary>
        /// For tags, the browse is limited to the document's own tags; example: tags 3 and 7 give
        /// "Dimension_ID IN (3, 7)". With no tags, "0=1" matches nothing. Other relations are not
        /// restricted.
        /// </summary>
        public long[] GetValueForManageRelationAction(string relationObjectGuid, IEnumerable<ItemUniqueId> ownerKeys)
        {
            if (relationObjectGuid == Business.Constants.Common.Objects.Tag.Guid || relationObjectGuid == Business.Constants.Common.Objects.PersonalTag.Guid)
            {
                var tags = this.model.GetDocumentTags().ConfigureAwait(false).GetAwaiter().GetResult();
                var restrictionString = "0=1";
                if (tags.Count > 0)
                {
                    restrictionString = $"Dimension_ID IN ({string.Join(", ", tags)})";
                }

                return GetRelationValues(relationObjectGuid, restrictionString);
            }

            return GetRelationValues(relationObjectGuid, string.Empty);
        }

        /// <summary>
        /// Returns null on cancel, a null result or an empty selection, so callers only have to
        /// check for null.
        /// </summary>
        private long[] GetRelationValues(string relationObjectGuid, string restriction)
        {
            var button = MessageBoxButton.OK;
            var values = this.model.BusinessItem.BrowseMultiSelect(relationObjectGuid, restriction, string.Empty, ref button);

            if (button == MessageBoxButton.Cancel || values == null || values.Length == 0)
            {
                return null;
            }

            return values;
        }

        public TInteractive GetInteractive<TInteractive>() where TInteractive : IInteractive
        {
            return this.model.BusinessItem.GetInteractive<TInteractive>();
        }

        public DropDownForm CreateDropDownForm(string controlName, DropDown dropDown)
        {
            // Ties the drop-down to the current host form, so a host must exist.
            return new DropDownForm(controlName, dropDown, this.model.BusinessItem, this.Host.GetForm, this);
        }
    }
}
