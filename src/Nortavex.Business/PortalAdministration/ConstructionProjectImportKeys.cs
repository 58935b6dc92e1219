/*
 * Handles the delete command for three construction-project import tree grids. After the user
 * confirms, it deletes the selected rows from the table mapped to the sending grid, then refreshes
 * that grid. A lazily built dictionary maps each grid name to its table and key column.
 * OnControlEvent looks the sender up in that dictionary and passes the selected ids to
 * DeleteMapping, which runs the delete in one transactional script.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using System.Linq;

namespace Nortavex.Business.PortalAdministration
{
    public class ConstructionProjectImportKeys : OblaTec.BW2Browser.BusinessObjects.BusinessItem
    {
        /// <summary>
        /// Keys are the grid names below. Each value pairs the table to delete from (Item1) with
        /// its ID column (Item2).
        /// </summary>
        private static readonly Lazy<Dictionary<string, Tuple<string, string>>> ImportTreeGrids = new Lazy<Dictionary<string, Tuple<string, string>>>(
            () => new Dictionary<string, Tuple<string, string>>
            {
                [TreeGridAccountImport] = new Tuple<string, string>("terpConstructionProjectAccountImport", "ConstructionProjectAccountImport_ID"),
                [TreeGridContactImport] = new Tuple<string, string>("terpConstructionProjectContactImport", "ConstructionProjectContactImport_ID"),
                [TreeGridProjectImport] = new Tuple<string, string>("terpConstructionProjectImport", "ConstructionProjectImport_ID")
            });

        private const string TreeGridAccountImport = "TGConstructionProjectAccountImport";
        private const string TreeGridContactImport = "TGConstructionProjectContactImport";
        private const string TreeGridProjectImport = "TGConstructionProjectImport";

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (e.Name == "MenuItem.DeleteItem")
            {
                // This is set before any early return, so it stays set even when nothing is
                // selected or the user answers No.
                e.Handled = true;
                long[] rowIndices = null;
                var ids = ((TreeGrid)sender).GetSelectedIDs(ref rowIndices);
                if (!ids.Any()) return;

                // ask for permission to delete
                var promptName = ids.Length > 1 ? "BW2ItemsDeletePrompt" : "BW2ItemDeletePrompt";
                // A No answer ends here, without deleting or refreshing.
                var result = Ask(YesNoResult.No, promptName);
                if (result == YesNoResult.No) return;

                Tuple<string, string> mapping;
                // A grid missing from the mapping deletes nothing, but it is still refreshed
                // below.
                if (ImportTreeGrids.Value.TryGetValue(sender.Name, out mapping))
                {
                    DeleteMapping(mapping.Item1, mapping.Item2, ids);
                }

                sender.RefreshData();
            }
        }

        private void DeleteMapping(string tableName, string keyFieldName, long[] ids)
        {
            using (var scriptObj = Portal.CreateDBScript())
            {
                // The transaction is opened and set to commit on Execute, so the DELETE is applied
                // as one unit.
                scriptObj.AddBeginTransaction();
                scriptObj.AddCommitAllTransactionsOnExecute();

                // The ids are joined with commas, so {3, 7} gives "IN (3,7)". The caller has
                // already returned on an empty selection, so the list is never empty.
                scriptObj.AddSQL($"DELETE FROM {tableName} WHERE {keyFieldName} IN ({string.Join(",", ids)})");
                scriptObj.Execute();
            }
        }
    }
}
