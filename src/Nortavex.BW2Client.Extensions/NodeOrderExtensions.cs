/*
 * Adds move up and move down actions to a tree grid whose rows carry an integer ordering property,
 * and keeps that property as a contiguous 1..n sequence. A new item gets the number right after
 * the selected row and, once saved, pushes later rows down by one. Each selection change renumbers
 * all rows by their current order, and the move actions swap the selected row with its neighbour.
 * Every change opens items for write, saves them into a DB script on the container's portal,
 * executes it, then refreshes the grid.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Database;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions
{
    namespace Grid
    {
        public static class NodeOrderExtensions
        {
            #region Extension methods
            
            #region AddNodeOrderActions

            public static void AddNodeOrderActions(this TreeGrid treeGrid, NodeOrderInfo info)
            {
                if (treeGrid == null) 
                    throw new ArgumentNullException(nameof(treeGrid));
                if (info == null) 
                    throw new ArgumentNullException(nameof(info));
                // No menu items or ordering handlers are attached while ShowFilters,
                // ShowTBFilterToolbarEnabled, ShowTBSearch or ShowTBTopEnabled is set.
                if (treeGrid.ShowFilters || treeGrid.ShowTBFilterToolbarEnabled || treeGrid.ShowTBSearch || treeGrid.ShowTBTopEnabled) 
                    return;
                // The first delegate performs the move and the second sets the menu item's Enabled
                // state. Both read the orders from the grid's InnerTable, not from the database.
                ItemActionInfo actionUp = new ItemActionInfo(
                        "moveup", 
                        "containermoveup", 
                        true ,
                        (interactive, menuItem) => ChangeNodeOrder(interactive,treeGrid, info.PropertyName, true),
                        (interactive, menuItem) => RefreshAction(treeGrid, info.PropertyName, menuItem, true)
                        );
                ItemActionInfo actionDown = new ItemActionInfo(
                        "movedown", 
                        "containermovedown", 
                        true ,
                        (interactive, menuItem) => ChangeNodeOrder(interactive,treeGrid, info.PropertyName, false),
                        (interactive, menuItem) => RefreshAction(treeGrid, info.PropertyName, menuItem, false)
                    );
                
                treeGrid.AddItemActions(actionUp, actionDown);
                // The variable is declared before assignment so the lambda can unsubscribe itself;
                // each subscription therefore runs once, on the first save after it is attached.
                BusinessItem.AfterSaveEventHandler afterSaveAction = null;
                afterSaveAction = (item =>
                {
                    item.ExecuteAsInteractive<IInteractive>(interactive =>
                    {
                        item.AfterSave -= afterSaveAction;
                        // The grid may have been disposed or closed between creating the item and
                        // saving it; in that case no renumbering is done.
                        if (treeGrid.Disposed || treeGrid.Container.ControlDataProvider.IsClosed) 
                            return;

                        // Shifts the rows at or after the saved item's order. Example: the saved
                        // item has 3 and the other rows have 1, 2, 3, 4; rows 3 and 4 are visited
                        // in order, the counter becomes 4 then 5, and both are recorded. If the
                        // others had 1, 2, 4, 5, both already match and nothing is written.
                        Dictionary<long, int> updateItems = new Dictionary<long, int>();
                        int nodeOrder = item.Properties[info.PropertyName].ValueAsInt32;
                        foreach (var k in treeGrid.InnerTable.GetTableRows().Select(row => new
                        {
                            Id = Convert.ToInt64(row[treeGrid.IDColumn]),
                            Order = Convert.ToInt32(row[info.PropertyName])
                        })
                            .Where(x => x.Id != item.ID && x.Order >= nodeOrder)
                            .OrderBy(x => x.Order)
                        )
                        {
                            if (++nodeOrder != k.Order)
                            {
                                updateItems.Add(k.Id, nodeOrder);
                            }
                        }

                        if (updateItems.IsEmpty())
                            return;
                        // All shifted rows are saved into one transactional script, which is
                        // executed once after the loop.
                        using (DBScript dbScript = treeGrid.Container.ControlDataProvider.Portal.CreateTransactionalDBScript())
                        {
                            foreach(var updateItem in updateItems)
                            {
                                BusinessItem bItem = treeGrid.Container.BusinessItem.OpenItem(updateItem.Key, BusinessItem.OpenStyle.OpenForWrite);
                                try
                                {
                                    bItem.Properties[info.PropertyName].Value = updateItem.Value;
                                    bItem.SaveAndCloseToDBScript(dbScript);
                                }
                                finally
                                {
                                    if (bItem != null && !bItem.IsClosed)
                                        bItem.Close();
                                    bItem = null;
                                }
                            }
                            dbScript.Execute();
                        }
                        // The grid is reloaded so its InnerTable holds the shifted numbers that
                        // the move actions and CheckSequence read.
                        treeGrid.RefreshData();
                    });
                });
                
                treeGrid.OnNewItem += delegate(TreeGrid s, BusinessItem i)
                {
                    i.ExecuteAsInteractive<IInteractive>(interactive =>
                    {
                        // The new item is placed directly after the selected row, so a selected
                        // order of 2 gives 3; with no selection it gets 1. Its later save shifts
                        // the rows that already held that number or higher.
                        int nodeOrder = 1;
                        if (treeGrid.SelectedItemID != 0)
                            nodeOrder += treeGrid.InnerTable.GetValueAsInt32(treeGrid.GetRowIndex(treeGrid.SelectedItemID), info.PropertyName);
                        i.Properties[info.PropertyName].Value = nodeOrder;
                        // The same handler instance is attached to every new item, which lets it
                        // detach itself by reference after running.
                        i.AfterSave += afterSaveAction;
                    });
                };
                
                // Every selection change rechecks the numbering, so the move actions can expect
                // contiguous values.
                treeGrid.SelectedItemIDChanged += delegate
                {
                    CheckSequence(treeGrid, info.PropertyName);
                };
            }
                        
            /// <summary>
            /// Renumbers all rows to 1..n in their current order and writes only the rows whose
            /// number changes. Example: orders 2, 5, 5, 9 become 1, 2, 3, 4; OrderBy is stable, so
            /// the two rows with 5 keep their table order. An empty grid returns at once.
            /// </summary>
            private static void CheckSequence(TreeGrid treeGrid, string propertyName)
            {
                if (treeGrid.InnerTable.RowCount == 0)
                    return;
                int nodeOrder = 1;
                Dictionary<long, int> updateItems = new Dictionary<long, int>();
                foreach (var item in treeGrid.InnerTable.GetTableRows()
                             .Select(row => new
                    {
                        Id = Convert.ToInt64(row[treeGrid.IDColumn]),
                        Order = Convert.ToInt32(row[propertyName])
                    })
                             .OrderBy(i => i.Order)
                        )
                {
                    if (nodeOrder != item.Order)
                    {
                        updateItems.Add(item.Id, nodeOrder);
                    }
                    nodeOrder++;
                }
                if (updateItems.IsEmpty())
                    return;
                
                treeGrid.Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
                {
                    using (DBScript dbScript = treeGrid.Container.ControlDataProvider.Portal.CreateDBScript())
                    {
                        // The transaction is opened explicitly and committed when the script
                        // executes, so all renumbered rows are written together.
                        dbScript.AddBeginTransaction();
                        dbScript.AddCommitAllTransactionsOnExecute();
                        foreach (var updateItem in updateItems)
                        {
                            BusinessItem bItem = treeGrid.Container.BusinessItem.OpenItem(updateItem.Key, BusinessItem.OpenStyle.OpenForWrite);
                            try
                            {
                                bItem.Properties[propertyName].Value = updateItem.Value;
                                bItem.SaveAndCloseToDBScript(dbScript);
                            }
                            finally
                            {
                                if (bItem != null && !bItem.IsClosed)
                                    bItem.Close();
                                bItem = null;
                            }

                        }
                        dbScript.Execute();
                    }
                });
                
                treeGrid.RefreshData();
            }
            
            /// <summary>
            /// Swaps the selected row's order with the row holding the adjacent number. Example:
            /// moving up from 3 gives the selected row 2, and the row that had 2 gets 3.
            /// </summary>
            private static void ChangeNodeOrder(IInteractive interactive, TreeGrid treeGrid, string propertyName, bool isUp)
            {
                long selectedItemId = treeGrid.SelectedItemID;
                if (selectedItemId == 0)
                    return;
                
                var nodeOrders = treeGrid.InnerTable.GetTableRows()
                    .Select(row => new
                    {
                        Id = Convert.ToInt64(row[treeGrid.IDColumn]),
                        Order = Convert.ToInt32(row[propertyName])
                    }).ToDictionary(k => k.Id, v => v.Order);
                // The adjacent number is one less when moving up and one more when moving down.
                int selectedItemOrder = nodeOrders[selectedItemId] + (isUp ? -1 : 1);
                // First needs a row holding exactly that number. RefreshAction disables the move
                // at either end of the range, and CheckSequence keeps the numbers contiguous, so
                // such a row is expected to exist.
                long updateItemId = nodeOrders.Where(i => i.Value == selectedItemOrder).Select(i => i.Key).First();
                using (DBScript dbScript = treeGrid.Container.ControlDataProvider.Portal.CreateDBScript())
                {
                    dbScript.AddBeginTransaction();
                    dbScript.AddCommitAllTransactionsOnExecute();
                    // Both items are opened before the try block, and the finally block closes
                    // whichever one is still open after saving.
                    BusinessItem bItemSource = treeGrid.Container.BusinessItem.OpenItem(selectedItemId, BusinessItem.OpenStyle.OpenForWrite);
                    BusinessItem bItemTarget = treeGrid.Container.BusinessItem.OpenItem(updateItemId, BusinessItem.OpenStyle.OpenForWrite);
                    try
                    {
                        bItemSource.Properties[propertyName].Value = selectedItemOrder;
                        bItemSource.SaveAndCloseToDBScript(dbScript);
                        // The target gets the selected row's original order, taken from the
                        // dictionary built before any change.
                        bItemTarget.Properties[propertyName].Value = nodeOrders[selectedItemId];
                        bItemTarget.SaveAndCloseToDBScript(dbScript);
                    }
                    finally
                    {
                        if (bItemSource != null && !bItemSource.IsClosed)
                            bItemSource.Close();
                        bItemSource = null;
                        if (bItemTarget != null && !bItemTarget.IsClosed)
                            bItemTarget.Close();
                        bItemTarget = null;
                    }
                    dbScript.Execute();
                }
                treeGrid.RefreshData();
            }
            
            /// <summary>
            /// Enables a move only for a writable grid with a selection that is not already at the
            /// end it moves toward. Example: with orders 1 to 4 and the row at 1 selected, up is
            /// disabled and down is enabled.
            /// </summary>
            private static void RefreshAction(TreeGrid treeGrid, string propertyName, MenuItem menuItem, bool isUp)
            {
                long selectedItemId = treeGrid.SelectedItemID;
                if (treeGrid.ReadOnly || selectedItemId == 0)
                {
                    menuItem.Enabled = false;
                    return;
                }
                var nodeOrders = treeGrid.InnerTable.GetTableRows()
                    .Select(row => new
                    {
                        Id = Convert.ToInt64(row[treeGrid.IDColumn]),
                        Order = Convert.ToInt32(row[propertyName])
                    }).ToDictionary(k => k.Id, v => v.Order);
                menuItem.Enabled = isUp? nodeOrders[selectedItemId] > nodeOrders.Values.Min() : nodeOrders[selectedItemId] < nodeOrders.Values.Max();
            }
            #endregion
            
            #endregion
        }
    }
}
