/*
 * Turns released purchase-proposal demand items into purchase orders. Selected rows are grouped by
 * warehouse, supplier account and delivery requirement. Each group gets one order with one line
 * per row, and each demand item is marked ordered and linked to its order and line. All saves go
 * into one transactional script that runs at the end. CanGeneratePurchaseOrder decides when
 * CreateOrder is offered, SetEditing returns released items to in-process, and ExpandSelection
 * widens the selection to rows matching the current one.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Database;
using System;
using System.Windows.Forms;
using static OblaTec.BW2Browser.Controls.TreeGrid;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using Nortavex.Business.Preview;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.ERP.Warehouse
{
    public class OverviewPurchaseProposalCreateOrders : CustomizablePreview, IMenuProvider
    {
        /// <summary>
        /// Name of the result grid that the context-menu controllers attach to.
        /// </summary>
        const string TreeGridName = "TreeGridSearchResult";

        protected override void OnCreate()
        {
            base.OnCreate();

            // 'Editing' moves released rows back to in-process; the '---' entries are separators
            // between the context-menu actions.
            AddMenuItemController("Editing", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);
            AddMenuItemController("---", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.None);

            AddMenuItemController("ExpandSelection", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);
            AddMenuItemController("---", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.None);

            AddMenuItemController("CreateOrder", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender == MainGrid)
            {
                if (e is OnShowContextMenu ocm && !ocm.IsLink && MainGrid.InnerTable.RowCount > 0)
                {
                    // Raises a menu change each time a non-link context menu opens over a
                    // non-empty grid, so visibility functions such as CanGeneratePurchaseOrder can
                    // be re-evaluated for the current selection.
                    OnMenuChanged(this, EventArgs.Empty);
                }
            }
        }
        
        private void SetEditing()
        {
            // Only released rows go back to in-process; rows in any other status, such as ordered,
            // are left unchanged.
            MainGrid.UpdateSelectedItems(bi =>
            {
                if (bi.Properties["ProductVariantDemandItem_Status_Dimension_ID"].ValueAsInt64 == Constants.Warehouse.Dimensions.DemandStatusReleased.Id)
                {
                    bi.Properties["ProductVariantDemandItem_Status_Dimension_ID"].ManagedValue = Constants.Warehouse.Dimensions.DemandStatusInProcess.Id;
                }
            });
        }

        private void CreateOrder()
        {
            // The hourglass is ended in the finally block even when building or executing the
            // script throws.
            Application.Hourglass();
            try
            {
                var t = MainGrid.InnerTable;
                var createOrders = new MultiValueHashtable(false);
                for (int i = 0; i < t.RowCount; i++)
                {
                    if (t.Rows[i].Selected)
                    {
                        var warehouse = t.GetValueAsInt64(i, "ProductVariantDemandItem_Warehouse_ID");
                        var account = t.GetValueAsInt64(i, "ProductVariantDemandItem_Account_ID");

                        // Rows without a linked sales document item (ID 0) count as requiring
                        // delivery; otherwise the sales item's flag is used.
                        var requiresDelivery = true;
                        if (t.GetValueAsInt64(i, "SalesDocumentItem_ID") != 0) {
                            requiresDelivery = t.GetValueAsBoolean(i, "SalesDocumentItem_RequiresDelivery");
                        }

                        // Grouping key, e.g. warehouse 12, account 34 and delivery required give
                        // '12;34;True'. Rows with the same key share one order, so one supplier's
                        // rows still split into separate orders by delivery requirement.
                        var key = warehouse + ";" + account + ";" + requiresDelivery;
                        createOrders.Add(key, i);
                    }
                }

                using (var dbs = Portal.CreateTransactionalDBScript())
                {
                    foreach(string key in createOrders.Keys)
                    {
                        // Row indices of this group in grid order; the first one supplies the
                        // order header.
                        var rows = createOrders.get_ItemArrayList(key);
                        int fix = Convert.ToInt32(rows[0]);
                        var order = CreateItem(Constants.Purchase.Objects.Order.Guid, false);
                        try
                        {
                            // All header values come from the first row. Warehouse and account
                            // match across the group because they are in the key; company, site
                            // and contact come from that row alone.
                            order.Properties["PurchaseDocument_Company_ID"].ManagedValue = t.GetValueAsInt64(fix, "ProductVariantDemandItem_Company_ID");
                            order.Properties["PurchaseDocument_CompanySite_ID"].ManagedValue = t.GetValueAsInt64(fix, "ProductVariantDemandItem_CompanySite_ID");
                            order.Properties["PurchaseDocument_Warehouse_ID"].ManagedValue = t.GetValueAsInt64(fix, "ProductVariantDemandItem_Warehouse_ID");
                            order.Properties["PurchaseDocument_Account_ID"].ManagedValue = t.GetValueAsInt64(fix, "ProductVariantDemandItem_Account_ID");
                            order.Properties["PurchaseDocument_AccountContact_ID"].ManagedValue = t.GetValueAsInt64(fix, "ProductVariantDemandItem_AccountContact_ID");

                            // The order header enters the script before its lines, which refer to
                            // it through ResolveID on its UniqueId rather than a database ID.
                            order.SaveToDBScript(dbs);

                            for (int i = 0; i < rows.Count; i++)
                            {
                                int ix = Convert.ToInt32(rows[i]);
                                var orderline = order.CreateItem(Constants.Purchase.Objects.ProductLine.Guid, false);

                                orderline.Properties["PurchaseDocumentItem_PurchaseDocument_ID"].ManagedValue = new ResolveID(order.UniqueId);
                                // Lines are numbered 1, 2, 3... in group order, and each line's
                                // delivery date is the demand item's order deadline.
                                orderline.Properties["PurchaseDocumentItem_NodeOrder"].ManagedValue = i + 1;
                                orderline.Properties["PurchaseDocumentItem_DeliveryDate"].ManagedValue = t.GetValueAsDateTime(ix, "ProductVariantDemandItem_DateOrderDeadline");
                                orderline.Properties["PurchaseDocumentItem_ProductVariant_ID"].ManagedValue = t.GetValueAsInt64(ix, "ProductVariantDemandItem_ProductVariant_ID");
                                orderline.Properties["PurchaseDocumentItem_Product_ID"].ManagedValue = t.GetValueAsInt64(ix, "ProductVariantDemandItem_Product_ID");
                                orderline.Properties["PurchaseDocumentItem_Quantity"].ManagedValue = t.GetValueAsDecimal(ix, "ProductVariantDemandItem_Quantity");
                                // RequiresDelivery is set only on lines whose demand item has a
                                // sales document item; the other lines keep their default.
                                if (t.GetValueAsInt64(ix, "SalesDocumentItem_ID") != 0)
                                {
                                    orderline.Properties["PurchaseDocumentItem_RequiresDelivery"].ManagedValue = t.GetValueAsBoolean(ix, "SalesDocumentItem_RequiresDelivery");
                                }

                                orderline.SaveAndCloseToDBScript(dbs);

                                // The demand item is updated in the same script: status ordered,
                                // plus links to the new order and line. Once executed, it is no
                                // longer released, so CanGeneratePurchaseOrder rejects it.
                                var pvdi = order.OpenItem(t.GetValueAsInt64(ix, "ProductVariantDemandItem_ID"), BusinessItem.OpenStyle.Normal);
                                try
                                {
                                    pvdi.Properties["ProductVariantDemandItem_Status_Dimension_ID"].ManagedValue = Constants.Warehouse.Dimensions.DemandStatusOrdered.Id;
                                    pvdi.Properties["ProductVariantDemandItem_PurchaseDocument_ID"].ManagedValue = new ResolveID(order.UniqueId);
                                    pvdi.Properties["ProductVariantDemandItem_PurchaseDocumentItem_ID"].ManagedValue = new ResolveID(orderline.UniqueId);
                                    pvdi.SaveAndCloseToDBScript(dbs);
                                }
                                finally
                                {
                                    // Closing here in finally releases the demand item even if
                                    // setting a property throws.
                                    BusinessItem.CloseItemIfOpen(pvdi);
                                }
                            }

                            order.CloseToDBScript(dbs);
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(order);
                        }
                    }
                    
                    // Nothing reaches the database before this single Execute; an exception
                    // earlier leaves the script unexecuted.
                    dbs.Execute();
                }
                
            }
            finally
            {
                Application.EndHourglass();
            }
        }

        /// <summary>
        /// Selects every row sharing product variant, company site and warehouse with the current
        /// row. The HashSet drops duplicate demand item IDs, and nothing happens when there is no
        /// current row.
        /// </summary>
        private void ExpandSelection()
        {
            var tGrid = MainGrid.InnerTable;
            var rix = tGrid.CurrentRowIndex;

            if (rix >= 0)
            {
                long productVariant = tGrid.GetValueAsInt64(rix, "ProductVariantDemandItem_ProductVariant_ID");
                long companySite = tGrid.GetValueAsInt64(rix, "ProductVariantDemandItem_CompanySite_ID");
                long warehouse = tGrid.GetValueAsInt64(rix, "ProductVariantDemandItem_Warehouse_ID");

                var ids = new HashSet<long>();

                for (int i = 0; i < tGrid.RowCount; i++)
                {
                    bool eq1 = tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_ProductVariant_ID") == productVariant;
                    bool eq2 = tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_CompanySite_ID") == companySite;
                    bool eq3 = tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_Warehouse_ID") == warehouse;

                    if (eq1 && eq2 && eq3)
                        ids.Add(tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_ID"));
                }

                MainGrid.SetSelection(ids.ToArray());
            }
        }

        /// <summary>
        /// True only when at least one row is selected and every selected row is released with a
        /// non-zero warehouse and supplier account. The scan stops at the first row that fails.
        /// CreateOrder relies on this check and does not repeat it.
        /// </summary>
        private bool CanGeneratePurchaseOrder()
        {
            var tGrid = MainGrid.InnerTable;
            int noofselected = 0;
            bool foundSelectedItemNotQualifiedForOrder = false;

            for (int i = 0; i < tGrid.RowCount; i++)
            {
                if (tGrid.Rows[i].Selected)
                {
                    noofselected++;

                    if (tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_Status_Dimension_ID") != Constants.Warehouse.Dimensions.DemandStatusReleased.Id
                        || tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_Warehouse_ID") == 0
                        || tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_Account_ID") == 0)
                    {
                        foundSelectedItemNotQualifiedForOrder = true;
                        break;
                    }
                }
            }

            return noofselected > 0 && !foundSelectedItemNotQualifiedForOrder;
        }

        /// <summary>
        /// Editing and ExpandSelection pass the incoming visibility through unchanged, while
        /// CreateOrder shows only when CanGeneratePurchaseOrder holds. Each action runs
        /// synchronously and returns a completed task.
        /// </summary>
        protected override ICollection<MenuItemInfo> GetMenuItems()
        {
            return new List<MenuItemInfo>
            {
                new ActionMenuItemInfo
                {
                    Key = "Editing",
                    CaptionKey = "BackToEdit",
                    PictureKey = "undo",
                    IsThereContextMenu = false,
                    IsVisibleFunc = i => i,
                    ActionTask = (ids, boids) =>
                    {
                        SetEditing();
                        return Task.FromResult<object>(null);
                    }
                },
                new ActionMenuItemInfo
                {
                    Key = "ExpandSelection",
                    CaptionKey = "SelectAllSame",
                    PictureKey = "comparison",
                    IsThereContextMenu = false,
                    IsVisibleFunc = i => i,
                    ActionTask = (ids, boids) =>
                    {
                        ExpandSelection();
                        return Task.FromResult<object>(null);
                    }
                },
                new ActionMenuItemInfo
                {
                    Key = "CreateOrder",
                    CaptionKey = "CreateOrders",
                    PictureKey = "document2",
                    IsThereContextMenu = false,
                    IsVisibleFunc = i => CanGeneratePurchaseOrder(),
                    ActionTask = (ids, boids) =>
                    {
                        CreateOrder();
                        return Task.FromResult<object>(null);
                    }
                }
            };
        }
    }
}
