/*
 * Business item for a workflow definition: it manages the definition's versions, its linked
 * activity template selectors and its copies. A runtime property, Runtime_RelatedItem_ID, holds an
 * item to link the definition to. That property decides whether the business solution GUID is
 * read-only, and whether saving writes a link row or pushes the GUID down to every version.
 * CreateNewVersion opens a new version seeded from the last one. CreateCopy queues the copied
 * definition, its template selectors and its newest version into one DBScript, then rewrites the
 * version XML so it points at the copied selectors. An "Import" menu button, added at creation and
 * placed on the selector grid during layout, copies an existing selector onto this definition.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows
{
    #region WorkflowDefinition

    public class WorkflowDefinition : BusinessItem
    {
        #region Overridable Methods

        protected override void OnCreate()
        {
            base.OnCreate();

            // Runtime-only ID of an item to link this definition to; a non-zero value switches
            // OnLayout and OnSaveInternal to their related-item branches.
            Properties.Add("Runtime_RelatedItem_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, PropertyInfo.ContentType.ctNormal, 0);

            InitMemberButtons();
        }
        protected override void OnLayout()
        {
            base.OnLayout();

            // The business solution GUID is locked when the definition is tied to a related item,
            // either one pending in the runtime property or one already linked in the database.
            if (Convert.ToInt64(Properties["Runtime_RelatedItem_ID"].Value) != 0)
            {
                Properties["WorkflowDefinition_BusinessSolution_Guid"].ReadOnly = true;
            }
            else if (ID != 0 && Convert.ToInt32(GetSQLValue(string.Concat("SELECT COUNT(*) FROM tbw2WorkflowDefinitionsItems INNER JOIN tbw2Items ON WorkflowDefinitionItem_Item_ID = Item_ID WHERE WorkflowDefinitionItem_WorkflowDefinition_ID = ", ID, " AND Item_BOID=[{GetItemIDByGUID(1423b7f1-1c49-4c93-be24-84dae6a0a1eb)}]"))) > 0)
            {
                Properties["WorkflowDefinition_BusinessSolution_Guid"].ReadOnly = true;
            }

            // This runs before ConfigureAdditionalMemberButtons, so when that method first places
            // the button on the grid toolbar, its own ID-based Enabled value overrides this one
            // for that pass.
            if (Menus.KeyExists("CopyActivityTemplateSelector"))
            {
                Menus["CopyActivityTemplateSelector"].Enabled = !ReadOnly;
            }

            ConfigureAdditionalMemberButtons();
        }
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            switch (sender.Name)
            {
                #region TGActivityTemplateSelectors

                case "TGActivityTemplateSelectors":
                    switch (e.Name)
                    {
                        case "MenuItem.NewItem":
                            e.Handled = true;

                            // The new selector gets this definition's ID as its related item, so
                            // saving the selector links it here.
                            BusinessItem bi1 = this.CreateItem("da7d6a50-cbfd-4af4-8589-b6c1c24f9c9e");
                            bi1.Properties["Runtime_RelatedItem_ID"].Value = this.ID;
                            bi1.ShowDialog();

                            break;
                        // New selectors need a saved parent ID, so the grid's new-item button is
                        // hidden while this definition is still unsaved.
                        case "QueryHideNewItemMember":
                            TreeGrid.QueryHideNewItemMember argH = (TreeGrid.QueryHideNewItemMember)e;

                            if (this.ID == 0)
                            {
                                argH.Show = false;
                                argH.Handled = true;
                            }
                            break;
                    }
                    break;

                #endregion
            }
        }
        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            // Convert.ToInt64 yields 0 for a null value, so an unset runtime property takes the
            // else branch.
            if (Convert.ToInt64(Properties["Runtime_RelatedItem_ID"].Value) != 0)
            {
                // The link row is only written when the definition is first inserted; later saves
                // of an item with a related ID add nothing.
                if (ID == 0)
                {
                    BusinessItem bi1 = CreateItem("743d38d5-5099-493f-b59d-0f754e4e2a26");
                    // ID is still 0 here, so the link refers to the definition through its
                    // UniqueId and a ResolveID, which the script resolves once the insert runs.
                    bi1.Properties["WorkflowDefinitionItem_WorkflowDefinition_ID"].Value = new ResolveID(UniqueId, true);
                    bi1.Properties["WorkflowDefinitionItem_Item_ID"].Value = Properties["Runtime_RelatedItem_ID"].Value;
                    bi1.SaveAndCloseToDBScript(dbs, false);
                }
            }
            else
            {
                if (Properties["WorkflowDefinition_BusinessSolution_Guid"].HasChanged)
                {
                    // A null or empty value is written as SQL NULL; anything else is passed
                    // through CDBStr before being placed in the UPDATE text.
                    string bs = (Properties["WorkflowDefinition_BusinessSolution_Guid"].Value != null ? Convert.ToString(Properties["WorkflowDefinition_BusinessSolution_Guid"].Value) : null);

                    if (string.IsNullOrEmpty(bs))
                    {
                        bs = "NULL";
                    }
                    else
                    {
                        bs = BW2GlobalModule.CDBStr(bs);
                    }

                    // Queued on the same script, so every version of this definition takes the
                    // changed business solution GUID in the same save.
                    string sql = string.Concat(@"UPDATE tbw2WorkflowDefinitionsVersions
                                   SET WorkflowDefinitionVersion_BusinessSolution_Guid = ", bs, " WHERE WorkflowDefinitionVersion_WorkflowDefinition_ID = ", ID);

                    dbs.AddSQL(sql);
                }
            }
        }
        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {
            // The import key is handled before the base handler runs; other keys go only to the
            // base.
            if (Key.Equals("CopyActivityTemplateSelector"))
            {
                CopyActivityTemplateSelector();
            }

            base.OnMenuItemClick(Key, button);
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Delete hook: for each template selector linked to the deleted item, it builds a separate
        /// delete for that selector. That delete is added to the caller's AdditionalDBScript so it
        /// runs with the main delete. If no rows match, nothing is queued.
        /// </summary>
        public static void OnDeleteItem(long ItemID, BusinessObjectInfo BOI, DeleteInfo DeleteInfo)
        {
            string sql = string.Concat("SELECT ActivityTemplateSelectorItem_ActivityTemplateSelector_ID FROM terpActivityTemplatesSelectorsItems WHERE ActivityTemplateSelectorItem_Item_ID = ", ItemID);

            Table t = Portal.CurrentInstance.GetTable(sql);

            for (int i = 0; i < t.RowCount; i++)
            {
                DeleteInfo di = Portal.CurrentInstance.CreateDeleteInfo(null);
                // The business object ID comes from the same GUID used to create selectors in the
                // grid's new-item handler.
                di.DeleteItem(Convert.ToInt64(t.GetValue(i, "ActivityTemplateSelectorItem_ActivityTemplateSelector_ID")), Portal.CurrentInstance.GetItemIDbyGUID("da7d6a50-cbfd-4af4-8589-b6c1c24f9c9e"));
                Portal.CurrentInstance.PerformDeleteInfo(di, DeleteInfo.AdditionalDBScript);
            }
        }

        #endregion

        #region Public Methods
        public void CreateNewVersion()
        {
            // Only one unpublished version may exist, so creation fails while a draft is pending.
            var check = Portal.GetTable(string.Concat("SELECT WorkflowDefinitionVersion_ID FROM tbw2WorkflowDefinitionsVersions WHERE WorkflowDefinitionVersion_WorkflowDefinition_ID = ", ID, " AND WorkflowDefinitionVersion_Published = 0"));
            if (check.RowCount > 0)
                throw new BW2Exception("There is an unpublished version");

            // Example: with LastVersion 3, the row for version 3 is fetched and the new version
            // gets 4. With LastVersion 0, GetWorkflowDefinitionVersion applies no version filter
            // and returns the newest row by ID.
            int version = Convert.ToInt32(Properties["WorkflowDefinition_LastVersion"].Value);
            var lastversion = GetWorkflowDefinitionVersion(version);

            WorkflowDefinitionVersion v = (WorkflowDefinitionVersion)CreateItem("579f97b2-0d95-4776-957e-6a63be273005");
            v.Properties["WorkflowDefinitionVersion_Version"].Value = version + 1;
            v.Properties["WorkflowDefinitionVersion_WorkflowDefinition_ID"].Value = ID;
            v.Properties["WorkflowDefinitionVersion_Description"].Value = "";
            v.Properties["WorkflowDefinitionVersion_BusinessSolution_Guid"].Value = Properties["WorkflowDefinition_BusinessSolution_Guid"].Value;

            // If no earlier version row is found, the new version starts with empty definition XML
            // and default settings.
            if (lastversion.RowCount > 0)
            {
                v.Properties["WorkflowDefinitionVersion_DefinitionXML"].Value = lastversion.GetValue(0, "WorkflowDefinitionVersion_DefinitionXML");
                v.Properties["WorkflowDefinitionVersion_WorkflowType"].Value = lastversion.GetValue(0, "WorkflowDefinitionVersion_WorkflowType");
                v.Properties["WorkflowDefinitionVersion_RollBackOnError"].Value = lastversion.GetValue(0, "WorkflowDefinitionVersion_RollBackOnError");
                v.Properties["WorkflowDefinitionVersion_DelayAfterError"].Value = lastversion.GetValue(0, "WorkflowDefinitionVersion_DelayAfterError");
                v.Properties["WorkflowDefinitionVersion_MaxRestartsAfterError"].Value = lastversion.GetValue(0, "WorkflowDefinitionVersion_MaxRestartsAfterError");
            }
            else
            {
                v.Properties["WorkflowDefinitionVersion_DefinitionXML"].Value = "";
            }

            // The version is only shown, not saved; persisting it is left to the opened form.
            v.Show();
        }
        #endregion

        #region Internal
        /// <summary>
        /// A version of 0 means "any", so the result is the row with the highest version ID for
        /// this definition. Otherwise it is the row for that version number, or an empty table.
        /// </summary>
        private Table GetWorkflowDefinitionVersion(int version = 0)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT TOP 1 * FROM [dbo].[tbw2WorkflowDefinitionsVersions] WHERE [WorkflowDefinitionVersion_WorkflowDefinition_ID] = ");
            sb.Append(BW2GlobalModule.CDBStr(ID));
            if (version != 0) {
                sb.Append(" AND [WorkflowDefinitionVersion_Version] = ");
                sb.Append(BW2GlobalModule.CDBStr(version));
            }
            sb.Append(" ORDER BY [WorkflowDefinitionVersion_ID] DESC");

            string query = sb.ToString();
            Table table = Portal.CurrentInstance.GetTable(query);

            return table;
        }
        private Table GetWorkflowDefinitionTemplatesIds()
        {
            string query = string.Concat("SELECT ActivityTemplateSelectorItem_ActivityTemplateSelector_ID FROM [dbo].[terpActivityTemplatesSelectorsItems] WHERE [ActivityTemplateSelectorItem_Item_ID] = ", ID);

            Table table = Portal.CurrentInstance.GetTable(query);

            return table;
        }
        public BusinessItem CreateCopy(DBScript dbs, long relatedItemID)
        {
            // The copy takes all properties of this item. Its name gets " - Copy" appended and its
            // version counter is reset.
            WorkflowDefinition copy = (WorkflowDefinition)CreateItem("46994c6f-d41e-4167-a229-be46d8800a07");
            copy.CopyFrom(this);

            copy.Properties["WorkflowDefinition_Name"].Value = string.Concat(copy.Properties["WorkflowDefinition_Name"].Value, " - Copy");
            copy.Properties["WorkflowDefinition_LastVersion"].Value = "0";
            
            // A copy made for a related item drops the business solution GUID. Because
            // Runtime_RelatedItem_ID is set and the copy is new, saving it also writes the link
            // row in OnSaveInternal.
            if (relatedItemID != 0)
            {
                copy.Properties["Runtime_RelatedItem_ID"].Value = relatedItemID;
                copy.Properties["WorkflowDefinition_BusinessSolution_Guid"].Value = "";
            }

            copy.SaveToDBScript(dbs);

            // Actividades - Guid
            Dictionary<string, string> activityGuids = new Dictionary<string, string>();

            //Copiar actividades
            Table templatesIds = GetWorkflowDefinitionTemplatesIds();

            // Each linked template selector is copied into the same script and linked to the copy
            // by ResolveID, since neither new ID exists yet. The source selector is opened
            // read-only and always closed.
            for (int i = 0; i < templatesIds.RowCount; i++)
            {
                ITemplateSelector template = (ITemplateSelector)OpenItem(Convert.ToInt64(templatesIds.GetValue(i, 0)), BusinessItem.OpenStyle.OpenReadOnly, null);
                try
                {
                    BusinessItem activityCopy = template.CreateCopy(dbs, 0);

                    BusinessItem bi = CreateItem("0704a93c-a62b-4394-b305-d708f77474c8");
                    bi.Properties["ActivityTemplateSelectorItem_ActivityTemplateSelector_ID"].Value = new ResolveID(activityCopy.UniqueId, true);
                    bi.Properties["ActivityTemplateSelectorItem_Item_ID"].Value = new ResolveID(copy.UniqueId, true);
                    bi.SaveAndCloseToDBScript(dbs, false);

                    // The map takes each source selector GUID to its copy's GUID, for rewriting
                    // the version XML; Dictionary.Add throws if a source GUID appears twice.
                    activityGuids.Add(((BusinessItem)template).GUID, activityCopy.GUID);
                }
                finally
                {
                    ((BusinessItem)template).Close();
                }
            }

            // Definición

            templatesIds = GetWorkflowDefinitionVersion();

            // Only the newest version is copied, whatever its number. It becomes version 1 of the
            // copy, is unpublished, and takes the copy's business solution GUID.
            if (templatesIds.RowCount > 0)
            {

                WorkflowDefinitionVersion vcopy = (WorkflowDefinitionVersion)CreateItem("579f97b2-0d95-4776-957e-6a63be273005");
                vcopy.CopyFrom(OpenItem(Convert.ToInt64(templatesIds.GetValue("WorkflowDefinitionVersion_ID")), BusinessItem.OpenStyle.OpenForWrite, null));

                vcopy.Properties["WorkflowDefinitionVersion_Version"].Value = "1";
                vcopy.Properties["WorkflowDefinitionVersion_WorkflowDefinition_ID"].Value = new ResolveID(copy.UniqueId, true);
                vcopy.Properties["WorkflowDefinitionVersion_Published"].Value = false;
                vcopy.Properties["WorkflowDefinitionVersion_BusinessSolution_Guid"].Value = copy.Properties["WorkflowDefinition_BusinessSolution_Guid"].Value;

                foreach (var item in activityGuids)
                {
                    // Example: if the XML names source selector GUID A, and A was copied to B,
                    // each A in the XML becomes B, so the copy's version refers to its own
                    // selectors.
                    vcopy.Properties["WorkflowDefinitionVersion_DefinitionXML"].Value = ((string)vcopy.Properties["WorkflowDefinitionVersion_DefinitionXML"].Value).Replace(item.Key, item.Value);
                }

                vcopy.SaveAndCloseToDBScript(dbs, false);
            }

            // The copy is closed into the script; nothing reaches the database until the caller
            // executes the script.
            copy.CloseToDBScript(dbs);

            return copy;
        }
        /// <summary>
        /// Parameterless action entry point: makes a copy with no related item.
        /// </summary>
        [CallableAction(CallableActionMode.None)]
        public void CreateCopy()
        {
            CreateCopy(0);
        }
        public void CreateCopy(long relatedItemID)
        {
            // All the saves queued by CreateCopy run inside one transaction that is committed on
            // Execute.
            using (DBScript dbs = Portal.CreateDBScript())
            {
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                CreateCopy(dbs, relatedItemID);

                dbs.Execute();
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Copia TemplateSelectors (Conjunto de actividades que puede usar la primera pantalla) en el item actual
        /// </summary>
        private void CopyActivityTemplateSelector()
        {
            // An unsaved definition is saved first, because the selector copy is linked through
            // this item's ID.
            if (ID == 0)
            {
                Save();
            }

            MessageBoxButton buttonPressed = MessageBoxButton.OK;
            // Browse returns the chosen selector's ID. A cancelled dialog or an ID of 0 skips the
            // import.
            long selectorID = Browse("c07ee693-abdb-459d-bb8c-17cefbf79e32", "", "", "", true, ref buttonPressed);

            if (buttonPressed != MessageBoxButton.Cancel && selectorID != 0)
            {
                BusinessItem bi = null;
                try
                {
                    bi = OpenItem(selectorID, BusinessItem.OpenStyle.OpenReadOnly, null);

                    ((ITemplateSelector)bi).CreateCopy(this.ID);
                }
                finally
                {
                    // The selector may already be closed by the copy step, so it is only closed if
                    // still open.
                    if(bi != null && !bi.IsClosed)
                        bi.Close();
                }
            }
        }

        private void InitMemberButtons()
        {
            try
            {
                // A failure to add the menu is logged instead of raised, so item creation
                // continues.
                Menus.Add("CopyActivityTemplateSelector", "Import", "AdmImport", "");
            }
            catch (Exception ex)
            {
                Portal.Trace.Log(ex, this);
            }
        }
        private void ConfigureAdditionalMemberButtons()
        {
            try
            {
                // The selector grid may be missing from the host layout, in which case no button
                // is placed.
                Control ctrl = Host["TGActivityTemplateSelectors"];
                if (ctrl != null)
                {
                    TreeGrid tg = (TreeGrid)ctrl;

                    // Checking the toolbar first keeps later layout passes from adding a second
                    // button cell.
                    if (!tg.ToolBar.get_Exists("CopyActivityTemplateSelector"))
                    {
                        int column = tg.ToolBar.AddCell(false);

                        var menu = Menus["CopyActivityTemplateSelector"];
                        // The button starts disabled for an unsaved definition, matching the
                        // hidden new-item button on the same grid.
                        menu.Enabled = this.ID != 0;

                        tg.ToolBar.Add(menu, true, column);
                    }
                }
            }
            catch (Exception ex)
            {
                Portal.Trace.Log(ex, this);
            }
        }

        #endregion
    }

    #endregion
}
