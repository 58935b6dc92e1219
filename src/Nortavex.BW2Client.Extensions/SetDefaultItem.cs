/*
 * Adds one toolbar action to a tree grid that makes the selected row the only row whose boolean
 * property is true. The action is built as an ItemActionInfo and passed to AddItemActions. Its
 * refresh delegate enables it only when a row is selected and that row's flag is still false.
 * Running the action writes every row whose flag disagrees to a transactional DB script, executes
 * it, and then disables the action.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;

namespace Nortavex.BW2Client.Extensions
{
    namespace Grid
    {
        public static class SetDefaultItemExtensions
        {

            #region Extension methods
            
            #region AddSetDefaultItemAction

            public static void AddSetDefaultItemAction(this TreeGrid treeGrid, SetDefaultItemInfo info)
            {
                if (treeGrid == null) 
                    throw new ArgumentNullException(nameof(treeGrid));
                if (info == null) 
                    throw new ArgumentNullException(nameof(info));
                ItemActionInfo actionSetDefault = new ItemActionInfo(
                    "Default", 
                    "GenTerminate", 
                    false ,
                    (interactive, menuItem) => SetDefaultItemAction(interactive, treeGrid, info, menuItem),
                    (interactive, menuItem) =>
                    {
                        // AddItemActions re-runs this check on every selection change and data
                        // refresh.
                        menuItem.Enabled = treeGrid.SelectedItemID != 0 &&
                                           !treeGrid.InnerTable.GetValueAsBoolean(
                                               treeGrid.GetRowIndex(treeGrid.SelectedItemID), info.PropertyName);
                    }
                );
                ItemActionExtensions.AddItemActions(treeGrid, actionSetDefault);

            }

            /// <summary>
            /// Writes only the rows whose flag disagrees with whether they are the selected row.
            /// Example: with flags A true, B false and C false, and B selected, A is set to false,
            /// B to true, and C is left alone. Nothing happens without a selection.
            /// </summary>
            private static void SetDefaultItemAction(IInteractive interactive, TreeGrid treeGrid, SetDefaultItemInfo info, OblaTec.BW2Browser.Tools.MenuItem menuItem)
            {
                if (treeGrid.SelectedItemID == 0)
                    return;
                using (DBScript dbScript = treeGrid.Container.ControlDataProvider.Portal.CreateTransactionalDBScript())
                {
                    foreach(var updateItem in treeGrid.InnerTable.GetTableRows()
                                .Select(row => new
                                {
                                    Id = Convert.ToInt64(row[treeGrid.IDColumn]), 
                                    BOId = Convert.ToInt64(row[treeGrid.BOIDColumn]),
                                    Value = Convert.ToBoolean(row[info.PropertyName])
                                })
                                .Where(x => x.Value != (x.Id == treeGrid.SelectedItemID)))
                    {
                        // Rows are opened by both their ID and their BOID column value.
                        BusinessItem bItem = treeGrid.Container.BusinessItem.OpenItem(
                            updateItem.Id, 
                            updateItem.BOId,
                            BusinessItem.OpenStyle.OpenForWrite);
                        // The finally block closes the item whenever saving left it open.
                        try
                        {
                            bItem.Properties[info.PropertyName].Value = updateItem.Id == treeGrid.SelectedItemID;
                            bItem.SaveAndCloseToDBScript(dbScript);
                        }
                        finally
                        {
                            if (bItem != null && !bItem.IsClosed)
                                bItem.Close();
                        }
                    }
                    dbScript.Execute();
                }

                // The selected row now holds the flag, so the action is disabled directly rather
                // than waiting for the refresh check.
                menuItem.Enabled = false;
            }

            #endregion
            
            #endregion
        }
        
        /// <summary>
        /// Carries the name of the boolean property used as the default flag; it is read from the
        /// grid's InnerTable and written to the opened items.
        /// </summary>
        public class SetDefaultItemInfo
        {
            public string PropertyName { get; }
            public SetDefaultItemInfo(string propertyName)
            {
                PropertyName = propertyName;
            }
        }
    }
}
