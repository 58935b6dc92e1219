/*
 * Drives the purchase-proposal grid of product-variant demand items. Users can release in-process
 * items, assign a supplier or warehouse to the selected rows, select all rows matching the current
 * one, and queue a background demand calculation. Opening a context menu calls UpdateMenuItems,
 * which checks that every selected row is still in process and rebuilds the supplier and warehouse
 * submenus from three queries. A clicked submenu entry comes back through OnMenuItemClick as a
 * colon-separated key holding the action and its arguments. A 5-second timer polls the job table
 * while a calculation job is running or scheduled, keeping the CalculateDemands menu disabled and
 * showing its progress.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Database;
using System;
using System.Windows.Forms;
using System.Data;
using static OblaTec.BW2Browser.Controls.TreeGrid;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using Nortavex.Business.Preview;
using Control = OblaTec.BW2Browser.Forms.Control;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Business.ERP.Warehouse
{
    public class OverviewPurchaseProposal : CustomizablePreview, IMenuProvider
    {
        /// <summary>
        /// Name of the result grid that the context-menu controllers attach to.
        /// </summary>
        const string TreeGridName = "TreeGridSearchResult";

        /// <summary>
        /// Polls the demand-calculation job. UpdateCalculateDemandsMenu starts it while a job is
        /// pending and stops it once none remains; OnClose also stops it.
        /// </summary>
        private readonly Timer updateDemandMenutimer;

        public OverviewPurchaseProposal()
        {
            updateDemandMenutimer = new System.Windows.Forms.Timer();
            // With 5000 ms, a finished job or new progress is noticed at most about five seconds
            // late.
            updateDemandMenutimer.Interval = 5000;
            updateDemandMenutimer.Tick += (sender, e) => UpdateCalculateDemandsMenu();
        }

        protected override void OnCreate()
        {
            base.OnCreate();
            // AssignSupplier and AssignWarehouse start out empty; UpdateMenuItems fills in their
            // children each time a context menu opens.
            Menus.Add("AssignSupplier", "AssignSupplier", "accounts", "");
            Menus.Add("AssignWarehouse", "AssignWarehouse", "warehouse", "");
            
            AddMenuItemController("Release", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);
            AddMenuItemController("---", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.None);

            AddMenuItemController("ExpandSelection", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);
            AddMenuItemController("---", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);

            // ContextMenuIfEnabled ties these entries to the Enabled flag that UpdateMenuItems
            // sets, so they show only when the selection is editable and there is something to
            // choose.
            AddMenuItemController("AssignSupplier", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenuIfEnabled);
            AddMenuItemController("---", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu);

            AddMenuItemController("AssignWarehouse", TreeGridName, "Custom", BusinessItem.MenuItemControllerType.ContextMenuIfEnabled);
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            
            if (sender == MainGrid)
            {
                // Only a real context menu (not a link) over a non-empty grid refreshes the menus.
                // UpdateMenuItems reads the current row, which is why an empty grid is excluded.
                if (e is OnShowContextMenu ocm && !ocm.IsLink && MainGrid.InnerTable.RowCount > 0)
                {
                    UpdateMenuItems();
                }
            }
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            // Keys have the form name:arg1:arg2:..., e.g. AssignSupplier:42:7::lru splits into
            // 'AssignSupplier', '42', '7', '', 'lru'. parts[1] is then the account and parts[2]
            // the procurement days.
            string[] parts = Key.Split(':');
            string keyPart = parts[0] ?? "";

            switch (keyPart)
            {
                case "AssignSupplier":
                    // The bare 'AssignSupplier:LRU' parent entry has only two parts and is ignored
                    // here, as is any key whose account does not parse.
                    if (parts.Length >= 3 && long.TryParse(parts[1], out var accountID))
                    {
                        SetSupplier(accountID, Convert.ToDouble(parts[2]));
                    }
                    break;
                case "AssignWarehouse":
                    if (parts.Length >= 2 && long.TryParse(parts[1], out var warehouseID))
                    {
                        SetWarehouse(warehouseID);
                    }
                    break;
            }
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();
            // First check once the layout exists: if a calculation is already pending, the menu is
            // disabled and polling starts.
            UpdateCalculateDemandsMenu();
        }

        protected override void OnClose(ref bool cancel)
        {
            base.OnClose(ref cancel);
            // Stops polling so the timer does not keep querying the job table after the form
            // closes.
            updateDemandMenutimer.Stop();
        }

        private void UpdateCalculateDemandsMenu()
        {
            // menu.Enabled doubles as the remembered state: enabled means no calculation job was
            // pending at the last check.
            var menu = Menus["CalculateDemands"];
            var oldEnabled = menu.Enabled;

            var progress = 0;
            var isfinished = false;
            try
            {
                // Looks for CalculateDemands jobs with no processor command that are running or
                // scheduled. Any row means a calculation is still pending, and the first row's
                // progress percentage is shown.
                var sql =
                    string.Format(
                        @"SELECT JobEngineEntry_ID, JobEngineEntry_ProgressPercent, JobEngineEntry_Status_Dimension_ID
FROM terpJobEngineEntries 
JOIN terpDimensions ON Dimension_ID = JobEngineEntry_ProcessorJob_ID
WHERE JobEngineEntry_ProcessorCommand_ID IS NULL
AND Dimension_Code='{0}'
AND JobEngineEntry_Status_Dimension_ID IN ({1}, {2})",
                        "CalculateDemands",
                        Constants.Jobs.Dimensions.JobEntryStatusRunning.Id,
                        Constants.Jobs.Dimensions.JobEntryStatusScheduled.Id);
                var res = Portal.GetTableNoCacheUpdate(sql);
                if (res.RowCount == 0)
                {
                    isfinished = true;
                }
                else
                {
                    progress = res.GetValueAsInt32(0, "JobEngineEntry_ProgressPercent");
                }
            }
            catch
            {
                isfinished = false;
            }

            // Menu and timer change only when the state flips. Example: the menu is enabled and
            // the query finds a scheduled job at 40%, so isfinished (false) differs from true; the
            // menu is disabled with tooltip '40%' and the timer starts. A later tick with no rows
            // flips it back and stops the timer. While the state stays the same, the tooltip is
            // not rewritten.
            if (isfinished != oldEnabled) {

                if (isfinished)
                {
                    menu.Enabled = true;
                    menu.PictureID = "Calculator";
                    menu.CurrentToolTipText = GetCaptionByKey("StartCalculation");
                    updateDemandMenutimer.Stop();
                }
                else
                {
                    menu.Enabled = false;
                    menu.PictureID = "jobrunning";
                    menu.CurrentToolTipText = string.Format("{0}%", progress);
                    updateDemandMenutimer.Start();
                }

                // Tells the host the menu changed, so the new enabled state, icon and tooltip are
                // displayed.
                OnMenuChanged(this, EventArgs.Empty);
            }
        }

        private void SetReleased()
        {
            // Only rows in the in-process status move to released; selected rows in any other
            // status are left as they are.
            MainGrid.UpdateSelectedItems(bi =>
            {
                var bp = bi.Properties["ProductVariantDemandItem_Status_Dimension_ID"];
                if(bp.ValueAsInt64 == Constants.Warehouse.Dimensions.DemandStatusInProcess.Id) {
                    bp.ManagedValue = Constants.Warehouse.Dimensions.DemandStatusReleased.Id;
                }
            });
        }

        private void SetSupplier(long accountID, double procurement)
        {
            MainGrid.UpdateSelectedItems(bi =>
            {
                // Change notifications stay off while the account and the deadline are set
                // together, and are switched back on afterwards.
                bi.Properties.SuppressPropertyChanged = true;

                bi.Properties["ProductVariantDemandItem_Account_ID"].ManagedValue = accountID;
                // The deadline is the due date minus the procurement days, e.g. due in 10 days
                // with 7 procurement days gives a deadline 3 days from today. Without a due date
                // the deadline is not touched.
                if (!bi.Properties["ProductVariantDemandItem_DateDue"].IsEmpty)
                {
                    bi.Properties["ProductVariantDemandItem_DateOrderDeadline"].ManagedValue = bi.Properties["ProductVariantDemandItem_DateDue"].ValueAsDateTime.AddDays(-procurement);
                }

                bi.Properties.SuppressPropertyChanged = false;
            });
        }

        private void SetWarehouse(long warehouseId)
        {
            MainGrid.UpdateSelectedItems(bi =>
            {
                bi.Properties["ProductVariantDemandItem_Warehouse_ID"].Value = warehouseId;
            });
        }

        private void StartDemandsCalculation()
        {
            // The job entry is written and executed in its own transaction before the menu
            // refresh, so the refresh query already finds the new scheduled job and disables the
            // menu.
            using(var dbs = Portal.CreateTransactionalDBScript()) 
            {
                JobEngine.AddJobForItemToDBScript(dbs, "CalculateDemands", Guid.NewGuid().ToString(), string.Empty, Portal.User.ID, string.Empty, 0);
                dbs.Execute();
            }

            UpdateCalculateDemandsMenu();
        }

        /// <summary>
        /// Selects every row sharing product variant, company site and warehouse with the current
        /// row. The HashSet drops duplicate demand item IDs, and nothing happens when there is no
        /// current row (index below 0).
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
        /// Adds one submenu entry for supplier row ixPVA of tPVA, judged against the due date of
        /// demand row ixPVDI in tPVDI. The entry key carries the account and
        /// procurement-plus-security time, which OnMenuItemClick passes to SetSupplier as the days
        /// to subtract from the due date.
        /// </summary>
        private void AddSupplier(MenuItem mi, Table tPVDI, int ixPVDI, Table tPVA, int ixPVA, string keySuffix)
        {
            long account = tPVA.GetValueAsInt64(ixPVA, "ProductVariantAccount_Account_ID");
            DateTime deliveryDate = tPVDI.GetValueAsDateTime(ixPVDI, "ProductVariantDemandItem_DateDue");
            DateTime orderDate = DateTime.Today;
            // Days, including fractions, from today to the due date; negative once the due date
            // has passed.
            decimal totaldays = (decimal)(deliveryDate.Subtract(orderDate).TotalDays);
            string prefix = "";
            string warning = "";
            decimal pt = tPVA.GetValueAsDecimal(ixPVA, "ProductVariantAccount_ProcurementTime");
            decimal ptt = pt + tPVA.GetValueAsDecimal(ixPVA, "ProductVariantAccount_ProcurementSecurityTime");

            // A missing due date (DateTime.MinValue) gets no warning. ' (--)' means the
            // procurement time alone exceeds the days left; ' (-)' means only the added security
            // time does. With 10 days left: pt 12 gives ' (--)', pt 8 with 3 security days gives '
            // (-)', pt 6 with 3 gives none.
            if (deliveryDate != DateTime.MinValue) {
                
                if (pt > totaldays) {
                    warning = " (--)";
                } else if (ptt > totaldays) {
                    warning = " (-)";
                }            
            }

            var item = mi.Add($"AssignSupplier:{account}:" + ptt.ToString() + ":" + keySuffix, "");
            item.CurrentCaption = $"{prefix}{Portal.Cache.GetItemTextMedium(account)}{warning}";
            item.PictureID = "LogProcurementSupplier";
            if (tPVA.GetValueAsBoolean(ixPVA, "ProductVariantAccount_MainSupplier"))
            { 
                item.PictureID = "LogProcurementSupplier";
            }
        }

        private void UpdateMenuItems()
        {
            // With no selected row, or any selected row not in process, all three entries are
            // disabled and the submenus keep their previous children.
            if (!EditableItemsSelected())
            {
                Menus["Release"].Enabled = false;
                Menus["AssignSupplier"].Enabled = false;
                Menus["AssignWarehouse"].Enabled = false;
                return;
            }

            Menus["Release"].Enabled = true;
            Menus["AssignWarehouse"].Enabled = true;

            var mi = Menus["AssignSupplier"];
            mi.Enabled = false;

            // Supplier choices are built from the current row only, even when several rows are
            // selected.
            var tPVDI = MainGrid.InnerTable;
            int ixPVDI = tPVDI.CurrentRowIndex;

            long productVariant = tPVDI.GetValueAsInt64(ixPVDI, "ProductVariantDemandItem_ProductVariant_ID");
            long companySite = tPVDI.GetValueAsInt64(ixPVDI, "ProductVariantDemandItem_CompanySite_ID");

            // sql1 lists this product variant's supplier assignments whose business object ID is
            // among the members of a configured business object group.
            var vendorBOID = $"ProductVariantAccount_BOID IN ({Portal.ConfigurationInfo.BusinessObjectGroupInfos["02e89eae-c57a-4517-beab-f64621c10de6"].MembersID})";
            var sql1 = $"SELECT * FROM terpProductsVariantsAccounts WHERE {vendorBOID} AND ProductVariantAccount_ProductVariant_ID={productVariant}";

            // sql2 returns up to five accounts already used on this variant's demand items, newest
            // demand item first. Procurement and security times come from the variant-supplier
            // row, falling back to the variant's own values. The aliases match sql1's column names
            // so AddSupplier can read either table.
            var sql2 = $"SELECT TOP 5 ProductVariantDemandItem_Account_ID AS ProductVariantAccount_Account_ID, COALESCE(ProductVariantAccount_MainSupplier,0) AS ProductVariantAccount_MainSupplier, COALESCE(ProductVariantAccount_ProcurementTime,ProductVariant_ProcurementTime) AS ProductVariantAccount_ProcurementTime, COALESCE(ProductVariantAccount_ProcurementSecurityTime,ProductVariant_ProcurementSecurityTime) AS ProductVariantAccount_ProcurementSecurityTime FROM (SELECT ProductVariantDemandItem_ProductVariant_ID, ProductVariantDemandItem_Account_ID, MAX(PurchaseDocument_Date) AS PVDI_Date, MAX(ProductVariantDemandItem_ID) AS PVDI_ID FROM terpProductsVariantsDemandsItems LEFT JOIN terpPurchaseDocuments ON PurchaseDocument_ID=ProductVariantDemandItem_PurchaseDocument_ID WHERE ProductVariantDemandItem_ProductVariant_ID={productVariant} GROUP BY ProductVariantDemandItem_Account_ID, ProductVariantDemandItem_ProductVariant_ID) tXX INNER JOIN terpProductsVariants ON ProductVariant_ID=ProductVariantDemandItem_ProductVariant_ID LEFT JOIN terpProductsVariantsAccounts ON ProductVariantAccount_ProductVariant_ID={productVariant} AND ProductVariantAccount_Account_ID=ProductVariantDemandItem_Account_ID ORDER BY PVDI_ID DESC";

            // sql3 lists the warehouses of the current row's company site, ordered by code.
            var sql3 = $"SELECT Warehouse_ID, Warehouse_Code FROM terpWarehouses WHERE Warehouse_CompanySite_ID={companySite} ORDER BY Warehouse_Code";

            var tables = GetTables(sql1, sql2, sql3);

            mi.Clear();

            // Finds the fastest supplier in sql1: lowest rounded procurement-plus-security time,
            // with ties broken by lower procurement time. The first row seeds the values, since
            // accountMinTT is 0 until then. Example: A with 5+2 and B with 6+1 both total 7, and A
            // stays because 5 < 6.
            decimal mintt = -1, minpt = -1;
            long accountMinTT = 0;

            for (int i = 0; i < tables[0].RowCount; i++) {
                // Values are rounded to whole days here (Math.Round, halves to even), while the
                // entries added through AddSupplier use the unrounded decimals.
                int pt = (int)Math.Round(tables[0].GetValueAsDecimal(i, "ProductVariantAccount_ProcurementTime"));
                int ptt = (int)Math.Round((pt + tables[0].GetValueAsDecimal(i, "ProductVariantAccount_ProcurementSecurityTime")));

                if (accountMinTT == 0)
                {
                    accountMinTT = tables[0].GetValueAsInt64(i, "ProductVariantAccount_Account_ID");
                    minpt = pt;
                    mintt = ptt;
                } else if (mintt > ptt || (mintt == ptt && minpt > pt)) {
                    accountMinTT = tables[0].GetValueAsInt64(i, "ProductVariantAccount_Account_ID");
                    minpt = pt;
                    mintt = ptt;
                }
            }

            if (accountMinTT != 0)
            {
                // The fastest entry comes first, followed by a separator, and the supplier's name
                // is appended to its caption.
                var fastestAccount = mi.Add($"AssignSupplier:{accountMinTT}:" + mintt.ToString() + ":fastest", "FastestSupplier", "methodcall", "");
                mi.AddSeparator();
                fastestAccount.CurrentCaption = fastestAccount.CurrentCaption + " (" + Portal.Cache.GetItemTextMedium(accountMinTT) + ")";
            }

            // The recently-used submenu is disabled when no earlier demand item of this variant
            // returned a row.
            var lru = mi.Add("AssignSupplier:LRU", "LeastRecentlyUsed", "redo", "");

            if (tables[1].RowCount == 0)
            {
                lru.Enabled = false;
            } else {
                for (int i = 0; i < tables[1].RowCount; i++)
                {
                    AddSupplier(lru, tPVDI, tPVDI.CurrentRowIndex, tables[1], i, ":lru");
                }
            }
            

            if(tables[0].RowCount > 0)
            {
                mi.AddSeparator();
                for (int i = 0; i < tables[0].RowCount; i++)
                {
                    AddSupplier(mi, tPVDI, tPVDI.CurrentRowIndex, tables[0], i, ":all");
                }
            }

            // The recently-used entry is always added above, so the supplier menu has children and
            // ends up enabled here.
            mi.Enabled = mi.GetChildren().Length > 0;

            mi = Menus["AssignWarehouse"];
            mi.Clear();

            // Each warehouse entry's key is AssignWarehouse followed by the first column
            // (Warehouse_ID), and its caption is the warehouse code. A site without warehouses
            // leaves the menu disabled.
            for (int i = 0; i < tables[2].RowCount; i++)
                mi.Add($"{"AssignWarehouse"}:{tables[2].GetValue(i, 0)}", "", "warehouse", "").CurrentCaption = tables[2].GetValueAsString(i, "Warehouse_Code");

            mi.Enabled = mi.GetChildren().Length > 0;
        }

        /// <summary>
        /// True only when at least one row is selected and every selected row is in process. The
        /// scan stops at the first selected row that is not.
        /// </summary>
        private bool EditableItemsSelected()
        {
            var tGrid = MainGrid.InnerTable;
            int noofselected = 0;
            bool foundSelectedItemIsNotEditable = false;

            for (int i = 0; i < tGrid.RowCount; i++)
            {
                if (tGrid.Rows[i].Selected)
                {
                    noofselected++;

                    if (tGrid.GetValueAsInt64(i, "ProductVariantDemandItem_Status_Dimension_ID") != Constants.Warehouse.Dimensions.DemandStatusInProcess.Id) 
                    {
                        foundSelectedItemIsNotEditable = true;
                        break;
                    }
                }
            }

            return noofselected > 0 && !foundSelectedItemIsNotEditable;
        }

        /// <summary>
        /// Release is visible only for editable selections, ExpandSelection passes the incoming
        /// visibility through unchanged, and CalculateDemands is always visible, with its enabled
        /// state managed by UpdateCalculateDemandsMenu. Each action runs synchronously and returns
        /// a completed task.
        /// </summary>
        protected override ICollection<MenuItemInfo> GetMenuItems()
        {
            return new List<MenuItemInfo>
            {
                new ActionMenuItemInfo
                {
                    Key = "Release",
                    CaptionKey = "ReleaseForOrder",
                    PictureKey = "item_released",
                    IsThereContextMenu = false,
                    IsVisibleFunc = i => EditableItemsSelected(),
                    ActionTask = (ids, boids) =>
                    {
                        SetReleased();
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
                    Key = "CalculateDemands",
                    CaptionKey = "DemandCalculation",
                    PictureKey = "Calculator",
                    IsThereContextMenu = false,
                    IsVisibleFunc = i => true,
                    ActionTask = (ids, boids) =>
                    {
                        StartDemandsCalculation();
                        return Task.FromResult<object>(null);
                    }
                }
            };
        }
    }
}
