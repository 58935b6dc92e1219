/*
 * Lists full-text index definitions in a tree grid and lets the user queue index jobs, and gives
 * those jobs and the grid access to the stored definition table and the SQL that drops and creates
 * views and full-text indexes. Each time the grid refreshes its data, the handler takes the
 * definitions from the registered provider. It matches them to grid rows by key, parses the XML
 * stored in each row using the language number from the helper, and writes whether the two are
 * equal. Menu clicks only add "FullTextIndex" or "FullTextReindexUpdates" jobs to a transactional
 * script. Startup chooses which definition provider the container returns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Messages;
using OblaTec.BW2Global;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.FullTextSearch
{
    public class FTIndexDefinitionsOverview : BusinessItem
    {
        /// <summary>
        /// Grid column holding each definition's id; rows are matched on it during loading, and the
        /// selected rows' values in it become the keys of rebuild jobs.
        /// </summary>
        private const string KeyColumnName = "FullTextIndexDefinition_Key";
        
        protected override void OnCreate()
        {
            base.OnCreate();
            // Both menus are registered here so that OnLayout and OnControlEvent can look them up
            // by key: "UpdateAllIndexes" goes on the grid toolbar and "RebuildIndex" on the row
            // context menu.
            this.Menus.Add("UpdateAllIndexes", "RebuildOutOfDateFulltextIndexes", "table_refresh", "");
            this.Menus.Add("RebuildIndex", "RebuildFulltextIndex", "table_refresh", "");
        }
        
        protected override void OnLayout()
        {
            base.OnLayout();

            // Takes the first TreeGrid among the host's controls; First throws when the layout has
            // none. From here on, every data refresh of that grid runs LoadData through the
            // handler.
            indexDefinitionTreeGrid = this.Host.GetControls().OfType<TreeGrid>().First();
            indexDefinitionTreeGrid.DataRefreshed += OnIndexDefinitionsTreeGridDataRefreshed;

            // AddCell returns the index of the new toolbar cell, and the update-all menu is placed
            // in that cell.
            int index = indexDefinitionTreeGrid.ToolBar.AddCell(false);
            indexDefinitionTreeGrid.ToolBar.Add(Menus["UpdateAllIndexes"], true, index);
        }
        
        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();            
        }
        
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // show context menu
            if (sender == indexDefinitionTreeGrid && e.Name == "OnShowContextMenu")
            {
                // A new menu holding only "RebuildIndex" is built each time a row context menu
                // opens. The event is marked handled, and the base handler still runs afterwards.
                OblaTec.BW2Browser.Tools.MenuBar menu = new OblaTec.BW2Browser.Tools.MenuBar();
                menu.Add(Menus["RebuildIndex"]);
                indexDefinitionTreeGrid.RowContextMenu = menu;
                e.Handled = true;
            }
            base.OnControlEvent(sender, e);
        }
        
        protected override void OnMenuItemClick(string Key, System.Windows.Forms.MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            // The base handler runs first; after it, the key alone decides which job is queued.
            if (Key == "RebuildIndex")
            {
                // Each selected row gets its own job and its own transactional script, so several
                // rows selected means several separate "FullTextIndex" jobs.
                foreach (int rowIndex in indexDefinitionTreeGrid.GetSelectedRowIndexes().ToList())
                {
                    string indexKey = indexDefinitionTreeGrid.InnerTable.GetValueAsString(rowIndex, KeyColumnName);
                    RebuildIndex(indexKey);
                }
            }
            else if (Key == "UpdateAllIndexes")
            {
                UpdateAllIndexes();
            }
        }

        private void UpdateAllIndexes()
        {
            // Queues one "FullTextReindexUpdates" job with no parameters and a fresh GUID, inside
            // a transactional script. No index work is done in this method.
            using (DBScript script = Portal.CreateTransactionalDBScript())
            {
                JobEngine.AddJobToDBScript(script, "FullTextReindexUpdates", Guid.NewGuid().ToString(), new System.Collections.Specialized.NameValueCollection(), 0, "");
                script.Execute();
            }
        }

        private void RebuildIndex(string key)
        {
            using (DBScript script = Portal.CreateTransactionalDBScript())
            {
                var parameters = new System.Collections.Specialized.NameValueCollection();
                // The definition key is the job's only parameter, under the name "id".
                parameters["id"] = key;
                JobEngine.AddJobToDBScript(script, "FullTextIndex", Guid.NewGuid().ToString(), parameters, 0, "");
                script.Execute();
            }
        }


        private TreeGrid indexDefinitionTreeGrid;
        /// <summary>
        /// Reentrancy guard for the data-refreshed handler.
        /// </summary>
        private bool inRefreshingData;

        private void OnIndexDefinitionsTreeGridDataRefreshed(TreeGrid sender)
        {
            // If RefreshDataLocal at the end of LoadData raises DataRefreshed again, the nested
            // call returns here at once instead of loading again. The flag is cleared in finally,
            // so an exception in LoadData does not leave the handler switched off.
            if (inRefreshingData)
                return;

            try
            {
                this.inRefreshingData = true;
                LoadData();
            }
            finally
            {
                this.inRefreshingData = false;
            }
        }

        private void LoadData()
        {
            // Comes from whichever provider Startup registered: a custom provider when one exists,
            // otherwise FTIndexDefinitionProvider.
            IDictionary<string, FTIndexDefinition> indexDefinitions = ContainerFactory.GetItem<IFTIndexDefinitionProvider>().GetFullTextIndexDefinitions();

            var table = indexDefinitionTreeGrid.InnerTable;
            var helper = new PrimeFTIndexDatabaseHelper(Portal);
            foreach (var fti in indexDefinitions.Values)
            {
                // A negative index means the key is not in the grid yet. The row is then appended,
                // and its index is the old count: with 5 rows, the new row is 5.
                int row = table.GetRowIndex(fti.Id, KeyColumnName);
                if (row < 0)
                {
                    row = table.RowCount;
                    table.Rows.Add(1);
                    table.SetValue(row, KeyColumnName, fti.Id);
                }
                table.SetValue(row, KeyColumnName, fti.Id);
                table.SetValue(row, "IndexDefinition_Source", fti.Source);
                try
                {
                    // Compares the stored XML in the row, parsed with the registry language
                    // number, against the provider's definition, and stores the result as a
                    // boolean. Any failure, including from GetLanguageNumber, is logged, leaves
                    // that row's previous EqualsGenerated value, and the loop moves on.
                    var ftiDB = FTIndexDefinition.Parse(table.GetValueAsString(row, "FullTextIndexDefinition_DefinitionXml"), helper.GetLanguageNumber());
                    table.SetValue(row, "IndexDefinition_EqualsGenerated", fti.Equals(ftiDB));
                }
                catch (Exception x)
                {
                    ts.Error1(x, "Failed to parse index definition");
                }
            }
            // Pushes the values set above to the display; this call is what the inRefreshingData
            // guard protects against.
            indexDefinitionTreeGrid.RefreshDataLocal();
        }

        static readonly TraceSource ts = new TraceSource("Portal.FTSearch");
    }

    /// <summary>
    /// Reads and writes tbw2FullTextIndexesDefinitions and runs drop and create SQL through the
    /// Portal it is given.
    /// </summary>
    public class PrimeFTIndexDatabaseHelper : IFTIndexDatabaseHelper
    {
        /// <summary>
        /// 1200000 ms is 20 minutes for creation and 300000 ms is 5 minutes for drops. Each is set
        /// both as the command timeout and as the script timeout.
        /// </summary>
        private const int CreateIndexedViewTimeoutMilliseconds = 1200000;
        private const int DropIndexedViewTimeoutMilliseconds = 300000;

        /// <summary>
        /// Registry entry whose value GetLanguageNumber parses as an integer.
        /// </summary>
        private const string LanguageRegistrySettingGuid = "792bdc67-af8b-429c-be1d-04dc3fbca6fb";

        private readonly Portal portal;

        public PrimeFTIndexDatabaseHelper(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Looks in business objects first, then in business object groups. If the id is in
        /// neither, it traces an error and returns null.
        /// </summary>
        public string LoadFTQueryTemplate(long boid)
        {
            string ftqt = null;
            if (portal.ConfigurationInfo.BusinessObjectInfos.Exists(boid))
            {
                ftqt = portal.ConfigurationInfo.BusinessObjectInfos[boid].FulltextQueryTemplate;
            }
            else if (portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(boid))
            {
                ftqt = portal.ConfigurationInfo.BusinessObjectGroupInfos[boid].FulltextQueryTemplate;
            }
            else
            {
                ts.TraceEvent(TraceEventType.Error, 1000, "Failed to found business object or group: {0}", GetBusinessObjectGuidAndDescription(boid));
            }
            return ftqt;
        }

        public void DropFTIndexes(IEnumerable<string> viewNames, IEnumerable<string> tableNames)
        {
            // When both sequences are empty, nothing runs and no script is created. Both sequences
            // may be enumerated twice, here and in the loops.
            if (viewNames.Any() == false && tableNames.Any() == false)
                return;
            
            using (var script = portal.CreateDBScript())
            {
                script.AutomaticCacheUpdate = false;
                script.AddCommandTimeout(DropIndexedViewTimeoutMilliseconds);
                script.Timeout = DropIndexedViewTimeoutMilliseconds;

                foreach (string viewName in viewNames)
                {                    
                    // The name goes through CDBStr for the OBJECT_ID argument and is written
                    // unchanged after DROP VIEW, so it must already be a usable identifier. The
                    // existence check lets a view that is already gone be skipped without an
                    // error.
                    script.AddSQL("IF OBJECT_ID(" + viewName.CDBStr() + ") IS NOT NULL DROP VIEW " + viewName);
                }

                // These statements are added after all view drops, so within the script every view
                // is dropped before any full-text index.
                foreach (string tableName in tableNames)
                {
                    // A full-text index is dropped only when sys.fulltext_indexes has a row for
                    // that table's object id.
                    script.AddSQL("IF (SELECT object_id FROM sys.fulltext_indexes WHERE object_id = object_id(" + tableName.CDBStr() + ")) IS NOT NULL DROP FULLTEXT INDEX ON " + tableName);
                }

                script.Execute();
            }
        }

        public void CreateFTIndexes(IEnumerable<string> commands)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "Creating indexes...");
            // A null sequence only writes the trace. An empty one still creates and executes a
            // script with no SQL.
            if (commands != null)
            {
                using (var script = portal.CreateDBScript())
                {
                    script.AutomaticCacheUpdate = false;
                    script.AddCommandTimeout(CreateIndexedViewTimeoutMilliseconds);
                    script.Timeout = CreateIndexedViewTimeoutMilliseconds;

                    foreach (string cmd in commands)
                    {
                        script.AddSQL(cmd);
                    }

                    script.Execute();
                }
            }
        }

        public void SaveCurrentIndexedFTDefinition(string id, string definition, string indexedViews)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "Saving current indexed definition for [" + id + "]...");

            using (DBScript script = portal.CreateTransactionalDBScript())
            {
                // Upsert keyed on the id. The updlock and serializable hints hold a range lock
                // inside the transactional script, so two saves for the same new key cannot both
                // take the INSERT branch. Both branches stamp the date with GETDATE().
                string sql = "IF EXISTS (SELECT TOP 1 1 \r\n" +
                            "FROM tbw2FullTextIndexesDefinitions WITH (updlock,serializable) \r\n" +
                            "WHERE FullTextIndexDefinition_Key = " + id.CDBStr() + ")\r\n\r\n" +
                            "UPDATE tbw2FullTextIndexesDefinitions \r\n" +
                            "SET FullTextIndexDefinition_DefinitionXML = " + definition.CDBStr() + ", \r\n" +
                            "    FullTextIndexDefinition_IndexedViews = " + indexedViews.CDBStr() + ", \r\n" +
                            "    FullTextIndexDefinition_Date=GETDATE()\r\n" +
                            "WHERE FullTextIndexDefinition_Key = " + id.CDBStr() + "\r\n\r\n" +
                            "ELSE\r\n\r\n" +
                            "INSERT INTO tbw2FullTextIndexesDefinitions (FullTextIndexDefinition_Key, FullTextIndexDefinition_DefinitionXML, FullTextIndexDefinition_IndexedViews, FullTextIndexDefinition_Date)\r\n" +
                            "VALUES (" + id.CDBStr() + ", " + definition.CDBStr() + ", " + indexedViews.CDBStr() + ", GETDATE())";
                script.AddSQL(sql);
                script.Execute();
            }
        }

        public void DeleteCurrentIndexedFTDefinition(string id)
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "Deleting current indexed definition for [" + id + "]...");

            using (DBScript script = portal.CreateTransactionalDBScript())
            {
                // Deleting a key that does not exist removes nothing and raises no error.
                string sql = "DELETE FROM tbw2FullTextIndexesDefinitions WHERE FullTextIndexDefinition_Key = " + id.CDBStr();
                script.AddSQL(sql);
                script.Execute();
            }
        }

        public string LoadFTIndexedViews(string id)
        {
            // Reads without updating the cache and takes the column from the first row. It returns
            // null when no row exists for the id.
            OblaTec.BW2Browser.Tools.Table currentTable = portal.GetTableNoCacheUpdate("SELECT [FullTextIndexDefinition_IndexedViews] FROM [tbw2FullTextIndexesDefinitions] WHERE [FullTextIndexDefinition_Key] = " + id.CDBStr());
            if (currentTable.RowCount > 0)
                return (string)currentTable.GetValue("FullTextIndexDefinition_IndexedViews");
            return null;
        }

        public string GetBusinessObjectGuidAndDescription(long boid)
        {
            try
            {
                // Normally returns "id, guid, description". If either cache lookup throws, only
                // the number is returned, for example 42 gives "42".
                string guid = portal.Cache.GetItemGuid(boid);
                string description = portal.Cache.GetItemTextMedium(boid);
                return boid + ", " + guid + ", " + description;
            }
            catch (Exception)
            {
                // may happen if there is a dangling reference (to a deleted boid)
                return boid.ToString();
            }
        }
        
        public int GetLanguageNumber()
        {
            // int.Parse throws when the registry value is not an integer.
            return int.Parse(portal.get_RegistryEntry(PrimeFTIndexDatabaseHelper.LanguageRegistrySettingGuid));
        }

        /// <summary>
        /// Maps each definition key to its stored XML. Dictionary.Add throws if the query returns
        /// the same key twice.
        /// </summary>
        public Dictionary<string, string> GetFullTextIndexDefinitions()
        {
            Dictionary<string, string> idx = new Dictionary<string, string>();
            string sql = "SELECT FullTextIndexDefinition_Key, FullTextIndexDefinition_DefinitionXML FROM tbw2FullTextIndexesDefinitions";
            var t = portal.GetTable(sql);
            for (int i = 0; i < t.RowCount; i++)
                idx.Add(t.GetValueAsString(i, "FullTextIndexDefinition_Key"), t.GetValueAsString(i, "FullTextIndexDefinition_DefinitionXML"));
            return idx;
        }

        /// <summary>
        /// Uses the same trace source name as the overview item.
        /// </summary>
        public static TraceSource ts = new TraceSource("Portal.FTSearch");
    }
    /// <summary>
    /// Registers the full-text services with the container when the module starts.
    /// </summary>
    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            ContainerFactory.Register<FTIndexDefinitionProvider>();
            // The choice is made inside the factory: a registered ICustomFTIndexDefinitionProvider
            // replaces the default FTIndexDefinitionProvider.
            ContainerFactory.Register<IFTIndexDefinitionProvider>(
                context => context.IsRegistered<ICustomFTIndexDefinitionProvider>() ? 
                    context.GetItem<ICustomFTIndexDefinitionProvider>() : 
                    context.GetItem<FTIndexDefinitionProvider>());
            // The full-text search instance is built from the Portal resolved from the container.
            ContainerFactory.RegisterInstance<IFullTextSearch>(c => new MsSqlFTIndex(c.GetItem<Portal>()));
        }
    }

    /// <summary>
    /// Provides overview of defined indexes in bw2 database and their status in Fulltext catalog
    /// </summary>
    public interface IFTIndexDefinitionProvider
    {
        /// <summary>
        /// Gets all indexes defined in Ms SQL Server
        /// </summary>
        IDictionary<string, FTIndexDefinition> GetFullTextIndexDefinitions();

        /// <summary>
        /// Gets index definition from Ms SQL Server
        /// </summary>
        FTIndexDefinition TryGetFullTextIndexDefinition(string id);
    }
    /// <summary>
    /// Provides direct access to the bw2 database for Fulltext index definitions.
    /// </summary>
    public interface IFTIndexDatabaseHelper
    {
        /// <summary>
        /// Loads view names by Fulltext index id (GUID).
        /// </summary>
        /// <param name="id">Fulltext index id (GUID)</param>
        /// <returns>Comma separated list of view names</returns>
        string LoadFTIndexedViews(string id);
        /// <summary>
        /// Returns the full-text query template of the business object or group with this id.
        /// </summary>
        string LoadFTQueryTemplate(long boid);
        /// <summary>
        /// Drops specified views and fulltext indexes.
        /// </summary>
        void DropFTIndexes(IEnumerable<string> viewNames, IEnumerable<string> tableNames);
        /// <summary>
        /// Executes DROP and CREATE scripts in single script
        /// </summary>
        void CreateFTIndexes(IEnumerable<string> commands);
        /// <summary>
        /// Inserts or updates the stored definition and indexed views for this id.
        /// </summary>
        void SaveCurrentIndexedFTDefinition(string id, string definition, string indexedViews);
        void DeleteCurrentIndexedFTDefinition(string id);
        string GetBusinessObjectGuidAndDescription(long boid);
        int GetLanguageNumber();
        Dictionary<string, string> GetFullTextIndexDefinitions();
    }
}
