/*
 * Turns one scheduled maintenance occurrence into a service order case and can later add Service
 * and Expense items to an existing case. CreateServiceOrder starts with
 * LoadMaintenanceObjectService, which gathers task product lines, personnel, contract conditions
 * and optional checklist items into a ServiceOrderSource. It then builds the case and queues its
 * product lines, checklist items, an occurrence record and link rows into one script. After that
 * script runs, it reopens the case to create its workflow. CreateMaintenanceServiceAndExpenses
 * reads the Service and Expense task items for a case's occurrences and creates only those not yet
 * linked. The static map of product BOIDs to link columns ties both paths together: it keeps those
 * products out of the product lines and selects which link column each created item fills.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Cases;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using DateFormat = Microsoft.VisualBasic.DateFormat;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    /// <summary>
    /// Generates service orders with revised tasks for the given maintenance object.
    /// </summary>
    public class ServiceGenerator
        : IMaintenanceServiceGenerator
    {
        /// <summary>
        /// Per product BOID, the action that creates a Service or Expense item for a result row of
        /// GetMaintenanceServiceAndExpensesSql. It holds the same two keys as
        /// serviceAndExpenseProductTypes, so any BOID the query returns has an action.
        /// </summary>
        readonly IDictionary<long, Action<DBScript, SupportRequest, ITableRow>> createServiceAndExpenseActions;

        /// <summary>
        /// Used for all item creation, opening and database reads in this class.
        /// </summary>
        protected readonly Portal portal;

        //
        // Constructor
        //

        public ServiceGenerator(Portal portal)
        {
            this.portal = portal;

            // Each lambda reads the static link-column map when it runs. Service items take their
            // no-clearable flag from Case_LaborCostsCovered, and Expense items take it from
            // Case_ExpensesCovered. Only Expense items get the extra callback that sets their
            // billing flags.
            createServiceAndExpenseActions = new Dictionary<long, Action<DBScript, SupportRequest, ITableRow>>
            {
                [Constants.Products.Objects.ServiceProduct.Id] =
                    (script, serviceOrder, row) => CreateServiceAndExpenseItem(
                        script,
                        serviceOrder,
                        row,
                        Constants.CustomerServices.Objects.Service.Guid,
                        "Case_LaborCostsCovered",
                        serviceAndExpenseProductTypes[Constants.Products.Objects.ServiceProduct.Id]),
                [Constants.Products.Objects.ExpenseProduct.Id] =
                    (script, serviceOrder, row) => CreateServiceAndExpenseItem(
                        script,
                        serviceOrder,
                        row,
                        Constants.CustomerServices.Objects.Expense.Guid,
                        "Case_ExpensesCovered",
                        serviceAndExpenseProductTypes[Constants.Products.Objects.ExpenseProduct.Id],
                        OnProjectExpenseItemAssigned),
            };
        }

        //
        // IMaintenanceServiceGenerator implementation
        //

        /// <inheritdoc/>
        public void CreateServiceOrder(ServiceOccurrenceData serviceOccurrence)
        {
            // This can throw LocalizableException from LoadContractConditions, before any item is
            // created or any SQL is queued.
            var source = LoadMaintenanceObjectService(
                serviceOccurrence.ServiceId,
                serviceOccurrence.ServiceTargetId,
                serviceOccurrence.Date);

            trace.Information0(
                $"Creating service order for [{portal.Cache.GetItemTextShort(serviceOccurrence.ServiceTargetId)}]," +
                $" service [{portal.Cache.GetItemTextShort(serviceOccurrence.ServiceId)}]" +
                $" on [{serviceOccurrence.Date:d}]" +
                $" with [{source.ProductLines.Count}] product lines");

            // The case exists only in memory here. The outer finally closes whichever instance
            // biServiceOrder refers to at that point.
            var biServiceOrder = CreateServiceOrderBusinessItem(source);
            try
            {
                // Everything below is queued into this script and sent only by Execute at the end
                // of the block.
                using (var script = portal.CreateTransactionalDBScript())
                {
                    // Link rows need the occurrence item, which is created later. The pairs are
                    // therefore collected now and turned into INSERTs after that item is queued.
                    var links = new List<(long taskItemId, string productLineGuid)>();
                    // The callback runs once per saved product line. It passes the task item id
                    // and the new sales document item's GUID.
                    CreateServiceOrderProductLinesToDbScript(script, biServiceOrder, source, (taskItemId, productLineGuid) =>
                    {
                        links.Add((taskItemId, productLineGuid));
                    });

                    // We have to save the business item because we will create dependent documents,
                    // and they must refer to the service order start date and project.
                    biServiceOrder.SaveToDBScript(script, false);

                    // Checklist items point at the case through a ResolveID of its UniqueId, so
                    // they are queued after the case save.
                    CreateServiceOrderChecklistItemsToDbScript(script, biServiceOrder, source);

                    // The case is closed only after the checklist items are queued, because those
                    // items are created through biServiceOrder.CreateItem.
                    biServiceOrder.CloseToDBScript(script);

                    // The occurrence record stores the service assignment, date and index of this
                    // generated occurrence. It also refers to the case through ResolveID, so both
                    // rows can be tied together inside the same script.
                    var maintenanceOccurrenceItem = portal.CreateItem(Constants.CustomerServices.Objects.MaintenanceServiceOccurrence.Guid);
                    try
                    {
                        maintenanceOccurrenceItem.Properties["MaintenanceServiceOccurrence_MaintenanceObjectService_ID"].Value = serviceOccurrence.ServiceAssignmentId;
                        maintenanceOccurrenceItem.Properties["MaintenanceServiceOccurrence_Date"].Value = serviceOccurrence.Date;
                        maintenanceOccurrenceItem.Properties["MaintenanceServiceOccurrence_Index"].Value = serviceOccurrence.Index;
                        maintenanceOccurrenceItem.Properties["MaintenanceServiceOccurrence_Case_ID"].Value = new ResolveID(biServiceOrder.UniqueId);

                        maintenanceOccurrenceItem.SaveAndCloseToDBScript(script, false);
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(maintenanceOccurrenceItem);
                    }

                    // With no product lines there are no links, and no INSERT is added.
                    if (!EnumerableExtensions.IsEmpty(links))
                    {
                        foreach (var link in links)
                        {
                            // Each row ties the occurrence, the maintenance task item and the
                            // created sales document item. Both new rows are referenced by GUID
                            // and resolved inside the script; the task item id is written as a
                            // number.
                            var sqlLink = string.Format(
                                $@"
INSERT INTO [terpMaintenanceServiceOccurrenceTaskItems](
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceServiceOccurrence_ID],
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceTaskItem_ID], 
    [MaintenanceServiceOccurrenceTaskItem_SalesDocumentItem_ID])
VALUES( 
    {ResolveID.FromGuid(script, maintenanceOccurrenceItem.GUID)},
    {link.taskItemId}, 
    {ResolveID.FromGuid(script, link.productLineGuid)})");
                            script.AddSQL(sqlLink);
                        }
                    }
                    // Runs everything queued above: product lines, case, checklist items,
                    // occurrence and links.
                    script.Execute();
                }

                // Reopening assigns the persisted case to biServiceOrder, so the outer finally
                // then works on this new instance rather than the one saved in the script.
                biServiceOrder = (SupportRequest)portal.OpenItem(biServiceOrder.GUID, BusinessItem.OpenStyle.OpenForWrite);
                try
                {
                    biServiceOrder.CreateSupportRequestWorkflowIfNeeded();
                }
                finally
                {
                    biServiceOrder?.Close();
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(biServiceOrder);
            }
        }

        /// <summary>
        /// Creates a service order business item.
        /// </summary>
        protected virtual SupportRequest CreateServiceOrderBusinessItem(ServiceOrderSource source)
        {
            // Every value comes from the source or its contract conditions. The coverage flags
            // stored here are what CreateServiceAndExpenseItem later reads back through
            // Case_LaborCostsCovered and Case_ExpensesCovered.
            var biServiceOrder = (SupportRequest)portal.CreateItem(Constants.CustomerServices.Objects.SupportRequest.Guid);

            biServiceOrder.Properties["Case_Item_ID"].Value = source.MaintenanceObjectId;
            biServiceOrder.Properties["Case_AssignedTo_Team_ID"].Value = source.TeamId;
            biServiceOrder.Properties["Case_AssignedTo_Personnel_ID"].Value = source.DefaultEmployeeId;
            biServiceOrder.Properties["Case_Subject"].Value = source.Subject;
            biServiceOrder.Properties["Case_Account_ID"].Value = source.AccountId;
            biServiceOrder.Properties["Case_AccountContact_ID"].Value = source.AccountContactId;
            // New cases start as Not Started. CreateServiceOrderProductLinesToDbScript may switch
            // this temporarily while it adds lines.
            biServiceOrder.Properties["Case_Status_Dimension_ID"].Value = Constants.CustomerServices.Dimensions.SupportRequestStatusNotStarted.Id;
            // Case_Item_ID and Case_MaintenanceObject_ID both receive the maintenance object id.
            biServiceOrder.Properties["Case_MaintenanceObject_ID"].Value = source.MaintenanceObjectId;
            biServiceOrder.Properties["Case_MaterialCostsCovered"].Value = source.ContractConditions.MaterialCostsCovered;
            biServiceOrder.Properties["Case_LaborCostsCovered"].Value = source.ContractConditions.LaborCostsCovered;
            biServiceOrder.Properties["Case_ExpensesCovered"].Value = source.ContractConditions.ExpensesCovered;
            biServiceOrder.Properties["Case_Project_ID"].Value = source.ContractConditions.ProjectId;
            // LoadMaintenanceObjectService always fills StartDate with the occurrence date, so
            // this branch matters only for overridden loaders.
            if (source.StartDate.HasValue)
            {
                biServiceOrder.Properties["Case_ScheduledStartDate"].Value = source.StartDate;
            }
            // The loader sets this to midnight of the following day; for example, an occurrence on
            // the 5th at 10:30 closes on the 6th at 00:00.
            biServiceOrder.Properties["Case_ScheduledCloseDate"].Value = source.CloseDate;

            return biServiceOrder;
        }

        /// <summary>
        /// Adds sql necessary to create the product lines of a service order.
        /// </summary>
        /// <param name="onAdded">Product line added to db script with original product line data.</param>
        protected virtual void CreateServiceOrderProductLinesToDbScript(
            DBScript dbs, SupportRequest biServiceOrder,
            ServiceOrderSource source,
            Action<long, string> onAdded)
        {
            // Returns before any status change and before CompleteProductItemCreationToDbscript,
            // so an empty source leaves the case untouched.
            if (!source.ProductLines.Any())
            {
                return;
            }

            // Stays null when the current status already allows product items, which tells the
            // restore step at the end to do nothing.
            long? previousStatus = null;

            // We are creating product lines only in Not Started or In Process state.
            if (!biServiceOrder.CaseStatusAllowProductItems())
            {
                // The old status is stored, and In Process is set only while the lines are
                // created; the stored status is written back after
                // CompleteProductItemCreationToDbscript.
                previousStatus = biServiceOrder.Properties["Case_Status_Dimension_ID"].ValueAsInt64;
                biServiceOrder.Properties["Case_Status_Dimension_ID"].Value = Constants.CustomerServices.Dimensions.SupportRequestStatusInProcess.Id;
            }

            // Node order is 1-based and follows the order of source.ProductLines, which the loader
            // sorts by task and then by task item order.
            var nodeOrder = 0;
            foreach (var productLine in source.ProductLines)
            {
                nodeOrder++;
                var biProductLine = CreateServiceOrderProductLineToDbScript(dbs, nodeOrder, biServiceOrder, productLine, source.ContractConditions);
                try
                {
                    biProductLine.SaveAndCloseToDBScript(dbs, false);
                    // Reported only after the save is queued, because the GUID passed on is the
                    // one the link INSERT resolves later.
                    onAdded(productLine.MaintenanceTaskItemId, biProductLine.GUID);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(biProductLine);
                }
            }

            // Called once after all lines and before the status is restored, so it runs while the
            // temporary status is still in place.
            biServiceOrder.CompleteProductItemCreationToDbscript(dbs);

            if (previousStatus.HasValue)
            {
                biServiceOrder.Properties["Case_Status_Dimension_ID"].Value = previousStatus.Value;
            }
        }

        /// <summary>
        /// Creates a document item in the database, representing a product line of the service order.
        /// </summary>
        protected virtual BusinessItem CreateServiceOrderProductLineToDbScript(
            DBScript dbs, int nodeOrder,
            SupportRequest biServiceOrder,
            MaintenanceTaskProductLineData productLineData,
            ContractConditions conditions)
        {
            // The line is created through the case with its node order, so it belongs to this
            // service order.
            var product = biServiceOrder.CreateProductItemToDbscript(dbs, nodeOrder);
            product.Properties["SalesDocumentItem_Product_ID"].Value = productLineData.ProductId;
            product.Properties["SalesDocumentItem_ProductVariant_ID"].Value = productLineData.ProductVariantId;
            product.Properties["SalesDocumentItem_Quantity"].Value = productLineData.Quantity;
            product.Properties["SalesDocumentItem_Name2"].Value = productLineData.Name;
            // When the contract covers material costs, the price is forced to 0. Otherwise it
            // keeps whatever the new item already holds.
            if (conditions.MaterialCostsCovered)
                product.Properties["SalesDocumentItem_Prize"].Value = 0;
            return product;
        }

        /// <summary>
        /// Adds sql necessary to create the checklist items of a service order.
        /// </summary>
        protected virtual void CreateServiceOrderChecklistItemsToDbScript(DBScript dbs, SupportRequest biServiceOrder, ServiceOrderSource source)
        {
            // Pre-incremented below, so the first checklist item gets order 1. An empty list
            // queues nothing.
            var nodeOrder = 0;
            foreach (var checklistItem in source.ChecklistItems)
            {
                var biChecklistItem = CreateServiceOrderChecklistItem(biServiceOrder, checklistItem, source.MaintenanceObjectId, ++nodeOrder);
                try
                {
                    biChecklistItem.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(biChecklistItem);
                }
            }
        }

        /// <summary>
        /// Creates a checklist item for the service order.
        /// </summary>
        protected virtual BusinessItem CreateServiceOrderChecklistItem(SupportRequest biServiceOrder, MaintenanceTaskChecklistItemData checklistItemData, long maintenanceObjectId, int nodeOrder)
        {
            // Created through the case item, which is why the case must still be open when this
            // runs.
            var biChecklistItem = biServiceOrder.CreateItem(Constants.CustomerServices.Objects.ChecklistItem.Guid);

            // Set as a ManagedValue ResolveID, because the case is saved in the same script and is
            // referenced by UniqueId.
            biChecklistItem.Properties["ChecklistItem_Case_ID"].ManagedValue = new ResolveID(biServiceOrder.UniqueId);

            biChecklistItem.Properties["ChecklistItem_Flag_Dimension_ID"].Value = checklistItemData.FlagDimensionId;
            biChecklistItem.Properties["ChecklistItem_Priority_Dimension_ID"].Value = checklistItemData.PriorityDimensionId;
            biChecklistItem.Properties["ChecklistItem_Name"].Value = checklistItemData.Name;
            biChecklistItem.Properties["ChecklistItem_Status"].Value = checklistItemData.Status;
            biChecklistItem.Properties["ChecklistItem_NodeOrder"].Value = nodeOrder;

            biChecklistItem.Properties["ChecklistItem_MaintenanceTask_ID"].Value = checklistItemData.MaintenanceTaskId;
            biChecklistItem.Properties["ChecklistItem_MaintenanceObject_ID"].Value = maintenanceObjectId;

            return biChecklistItem;
        }

        /// <summary>
        /// Maps each Service or Expense product BOID to the link-table column that holds the
        /// created item's id. The keys fill the query's IN list and keep these products out of
        /// service order product lines. The values choose which column shows an item already
        /// exists.
        /// </summary>
        private static readonly IDictionary<long, string> serviceAndExpenseProductTypes = new Dictionary<long, string>
        {
            [Constants.Products.Objects.ServiceProduct.Id] = "MaintenanceServiceOccurrenceTaskItem_Service_ID",
            [Constants.Products.Objects.ExpenseProduct.Id] = "MaintenanceServiceOccurrenceTaskItem_Expense_ID",
        };

        /// <summary>
        /// Makes a database selection of product lines, where products are Services or Expenses.
        /// Creates items in BW respectively and saves it to the database through transactions.
        /// </summary>
        public virtual void CreateMaintenanceServiceAndExpenses(SupportRequest serviceOrder)
        {
            // Returns one row per Service or Expense task item of every occurrence linked to this
            // case.
            var sql = GetMaintenanceServiceAndExpensesSql(serviceOrder);
            var maintenanceServicesAndExpenses = portal.GetTableNoCacheUpdate(sql);
            // Nothing to create, so no script is opened.
            if (maintenanceServicesAndExpenses.RowCount == 0)
            {
                return;
            }

            var createItems = new List<Action<DBScript>>();
            foreach (var row in maintenanceServicesAndExpenses.GetTableRows())
            {
                // The product BOID selects which link column to check for this row.
                var productBoid = Convert.ToInt64(row["Product_BOID"]);
                var itemFieldName = serviceAndExpenseProductTypes[productBoid];
                // A value of 0 in that column means no item was recorded for this occurrence and
                // task item, so only such rows get an action. For example, with one service row
                // already linked and one expense row not linked, only the expense item is created.
                if (Convert.ToInt64(row[itemFieldName]) == 0
                    && createServiceAndExpenseActions.TryGetValue(productBoid, out var action))
                {
                    // The row is captured, and the action is deferred, so a script is opened only
                    // when at least one item must be created.
                    createItems.Add(script => action(script, serviceOrder, row));
                }
            }

            if (createItems.IsEmpty())
            {
                return;
            }

            // Unlike CreateServiceOrder, this uses a plain script with an explicit begin
            // transaction and commit-on-execute, so all new items and links are committed
            // together.
            using (var script = portal.CreateDBScript())
            {
                script.AddCommitAllTransactionsOnExecute();
                script.AddBeginTransaction();
                foreach (var createItem in createItems)
                {
                    createItem(script);
                }

                script.Execute();
            }
        }

        /// <summary>
        /// Walks from the case's occurrences through the active service assignment, active service
        /// and active tasks down to their items. It keeps only products whose BOID is a key of the
        /// map. The LEFT JOIN adds any existing link row, so items without a link still appear.
        /// </summary>
        private string GetMaintenanceServiceAndExpensesSql(SupportRequest serviceOrder)
        {
            return string.Format($@"
SELECT 
    Product_BOID,
    MaintenanceServiceOccurrenceTaskItem_Service_ID,
    MaintenanceServiceOccurrenceTaskItem_Expense_ID,
    MaintenanceTaskItem_Product_ID, 
    MaintenanceTaskItem_Quantity, 
    MaintenanceTaskItem_Name,
    MaintenanceServiceOccurrence_ID,
    MaintenanceTaskItem_ID
FROM [dbo].[terpMaintenanceServiceOccurrences]
JOIN [dbo].[terpMaintenanceObjectsServices] ON 
    [MaintenanceObjectService_ID] = [MaintenanceServiceOccurrence_MaintenanceObjectService_ID] AND
    [MaintenanceObjectService_Active] = 1
JOIN [dbo].[terpMaintenanceObjects] ON 
    [MaintenanceObject_ID] = [MaintenanceObjectService_MaintenanceObject_ID]
JOIN [dbo].[terpMaintenanceServices] ON 
    [MaintenanceService_ID] = [MaintenanceObjectService_MaintenanceService_ID] AND
    [MaintenanceService_Active] = 1
JOIN [dbo].[terpMaintenanceTasks] ON 
    [MaintenanceTask_MaintenanceService_ID] = [MaintenanceService_ID] AND
    [MaintenanceTask_Active] = 1
JOIN [dbo].[terpMaintenanceTasksItems] ON
    [MaintenanceTaskItem_MaintenanceTask_ID] = [MaintenanceTask_ID]
JOIN [dbo].[terpProducts] ON 
    [Product_ID] = [MaintenanceTaskItem_Product_ID] AND
    [Product_BOID] IN ({string.Join(",", serviceAndExpenseProductTypes.Keys)})
LEFT JOIN [dbo].[terpMaintenanceServiceOccurrenceTaskItems] ON 
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceServiceOccurrence_ID] = [MaintenanceServiceOccurrence_ID] AND
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceTaskItem_ID] = [MaintenanceTaskItem_ID]
WHERE [MaintenanceServiceOccurrence_Case_ID] = {serviceOrder.ID}");
        }

        /// <summary>
        /// Creates one Service or Expense item from a task item row and queues a link row that
        /// records it for the occurrence. The personnel is the current user, the start time is the
        /// current moment, and the remarks come from the task item name.
        /// </summary>
        private void CreateServiceAndExpenseItem(
                    DBScript script,
                    SupportRequest serviceOrder,
                    ITableRow row,
                    string boGuid,
                    string fieldNoClearableQuantity,
                    string itemFieldName,
                    Action<BusinessItem> onProjectAssigned = null)
        {
            var item = portal.CreateItem(boGuid);
            try
            {
                item.Properties["Service_Personnel_ID"].Value = portal.User.ID;
                item.Properties["Service_Project_ID"].Value = serviceOrder.Properties["Case_Project_ID"].Value;
                item.Properties["Service_ProjectTask_ID"].Value = serviceOrder.Properties["Case_ProjectTask_ID"].Value;
                // Runs after the project fields are set and before the remaining fields. For
                // expenses, this sets the billable flags.
                onProjectAssigned?.Invoke(item);
                // The case flag named by the caller, labor for services and expenses for expenses,
                // decides whether the quantity is marked as not clearable.
                item.Properties["Service_NoClearableQuantity"].Value = serviceOrder.Properties[fieldNoClearableQuantity].ValueAsBoolean;
                item.Properties["Service_Product_ID"].Value = Convert.ToInt64(row["MaintenanceTaskItem_Product_ID"]);
                item.Properties["Service_DateStart"].Value = DateTime.Now;
                item.Properties["Service_Quantity"].Value = Convert.ToDecimal(row["MaintenanceTaskItem_Quantity"]);
                item.Properties["Service_Remarks"].Value = Convert.ToString(row["MaintenanceTaskItem_Name"]);
                item.Properties["Service_ServiceOrder_Case_ID"].Value = serviceOrder.ID;
                item.SaveAndCloseToDBScript(script, false);

                // The occurrence and task item ids come straight from the row. The new item's id
                // is resolved from its GUID inside the script, and the column is the one mapped
                // for the product type.
                var sqlExpense = string.Format($@"
INSERT INTO [terpMaintenanceServiceOccurrenceTaskItems](
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceServiceOccurrence_ID],
    [MaintenanceServiceOccurrenceTaskItem_MaintenanceTaskItem_ID], 
    [{itemFieldName}])
VALUES( 
    {row["MaintenanceServiceOccurrence_ID"]},
    {row["MaintenanceTaskItem_ID"]}, 
    {ResolveID.FromGuid(script, item.GUID)})");
                script.AddSQL(sqlExpense);
            }
            finally
            {
                // SaveAndCloseToDBScript normally closes the item. This step closes it only if an
                // exception left it open.
                if (!(item is null) && !item.IsClosed)
                {
                    item.Close();
                }
            }
        }
        
        /// <summary>
        /// Expense items are marked billable and not an expenditure.
        /// </summary>
        private void OnProjectExpenseItemAssigned(BusinessItem businessItem)
        {
            businessItem.Properties["Expense_Billable"].Value = true;
            businessItem.Properties["Expense_Expenditure"].Value = false;
        }

        /// <summary>
        /// Loads the source of service order creation from the database.
        /// </summary>
        /// <param name="maintenanceServiceId">Id of the maintenance service from which to create.</param>
        /// <param name="maintenanceObjectId">Id of the maintenance object for which to create.</param>
        /// <param name="date"><see cref="ServiceOccurrenceData.Date"/> for which to generate occurrence.</param>
        protected virtual ServiceOrderSource LoadMaintenanceObjectService(long maintenanceServiceId, long maintenanceObjectId, DateTime date)
        {
            // Returns one row per task item, ordered by task and then item node order, and this
            // order becomes the product line order. The LEFT JOINs keep a row even when the
            // service has no tasks or items, so the header values at row 0 are still available;
            // such rows have a task item id of 0.
            var sqlTask = string.Format($@"SELECT MaintenanceTask_ID, 
MaintenanceTaskItem_ID, 
MaintenanceTaskItem_Product_ID, 
MaintenanceTaskItem_ProductVariant_ID, 
MaintenanceTaskItem_Quantity, 
MaintenanceTaskItem_Name,
MaintenanceService_Team_ID,
MaintenanceService_Name, 
MaintenanceObject_Account_ID, 
MaintenanceObject_AccountContact_ID, 
MaintenanceObject_ID
FROM terpMaintenanceServices
JOIN terpMaintenanceObjects ON MaintenanceObject_ID = {maintenanceObjectId}
LEFT JOIN terpMaintenanceTasks ON MaintenanceTask_MaintenanceService_ID = MaintenanceService_ID
LEFT JOIN terpMaintenanceTasksItems ON MaintenanceTaskItem_MaintenanceTask_ID = MaintenanceTask_ID
WHERE MaintenanceService_ID = {maintenanceServiceId}
ORDER BY MaintenanceTask_NodeOrder, MaintenanceTaskItem_NodeOrder");

            var sqlPersonnel = string.Format($@"SELECT MaintenancePersonnel_Personnel_ID, MaintenancePersonnel_IsDefault
FROM terpMaintenancePersonnels
WHERE MaintenancePersonnel_MaintenanceService_ID = {maintenanceServiceId}");

            // Both queries run in one call, and the result tables come back in the order given.
            var tables = portal.GetTables(sqlTask, sqlPersonnel);
            var serviceSource = tables[0];
            var personnelSource = tables[1];
            // Header fields are read from the first row, since every row repeats the same service
            // and object columns.
            var source = new ServiceOrderSource
            {
                MaintenanceObjectId = maintenanceObjectId,
                AccountId = serviceSource.GetValueAsInt64(0, "MaintenanceObject_Account_ID"),
                AccountContactId = serviceSource.GetValueAsInt64(0, "MaintenanceObject_AccountContact_ID"),
                TeamId = serviceSource.GetValueAsInt64(0, "MaintenanceService_Team_ID"),
                Subject = serviceSource.GetValueAsString(0, "MaintenanceService_Name"),
                StartDate = date,
                CloseDate = date.Date.AddDays(1),
            };
            // Drops rows without a task item, which come from the LEFT JOINs, and drops Service or
            // Expense products. Each product's BOID is looked up through the portal per row.
            var productLines = serviceSource
                .GetTableRows()
                .Where(i => i.AsInt64("MaintenanceTaskItem_ID") != 0
                            && !serviceAndExpenseProductTypes.Keys.Contains(portal.GetItemBOID(i.AsInt64("MaintenanceTaskItem_Product_ID"))))
                .Select(r => new MaintenanceTaskProductLineData
                {
                    MaintenanceServiceId = maintenanceServiceId,
                    MaintenanceTaskItemId = r.AsInt64("MaintenanceTaskItem_ID"),
                    ProductId = r.AsInt64("MaintenanceTaskItem_Product_ID"),
                    ProductVariantId = r.AsInt64("MaintenanceTaskItem_ProductVariant_ID"),
                    Quantity = r.AsDecimal("MaintenanceTaskItem_Quantity"),
                    Name = r.AsString("MaintenanceTaskItem_Name"),
                });
            source.AddProductLines(productLines);

            // Throws when no usable contract exists, which stops CreateServiceOrder before
            // anything is written.
            source.ContractConditions = LoadContractConditions(maintenanceObjectId, date);

            // Each personnel row becomes an employee identifier paired with its default flag.
            var employees = personnelSource
                .GetTableRows()
                .Select(r => (
                    Item: new ItemUniqueId(r.AsInt64("MaintenancePersonnel_Personnel_ID"),
                        Constants.Organization.Objects.Employee.Id),
                    IsDefault: r.AsBoolean("MaintenancePersonnel_IsDefault")))
                .ToList();
            // Picks the employee flagged as default, else the first listed one. OrderByDescending
            // is a stable sort, so among several defaults the first in query order wins. With no
            // personnel rows FirstOrDefault returns a default tuple whose Item is the default id, and the
            // default employee id is then 0.
            source.DefaultEmployeeId = employees
                .OrderByDescending(x => x.IsDefault)
                .FirstOrDefault()
                .Item.Id;
            // All listed employees are added, including the default one.
            source.AddEmployees(employees.Select(x => x.Item));

            // Checklist items are loaded only when the registry setting is on. The converter is
            // resolved from the container each time.
            if (Constants.CustomerServices.Registry.ActiveChecklist.Value)
            {
                var converter = ContainerFactory.GetItem<IMaintenanceTaskToChecklistConverter>();
                source.AddChecklistItems(converter.LoadChecklistItems(new[] { maintenanceServiceId }));
            }

            return source;
        }

        /// <summary>
        /// Loads the contract conditions from the database.
        /// </summary>
        /// <exception cref="LocalizableException">No released contract with a project is valid on the given date.</exception>
        protected virtual ContractConditions LoadContractConditions(long maintenanceObjectId, DateTime date)
        {
            // Selects every contract of the object valid on the date: started on or before it, and
            // either open-ended or ending on or after it.
            string sql = string.Format(
                    $@"SELECT SalesDocument_ID
, SalesDocument_Number
, SalesDocument_Project_ID
, SalesDocument_Edit_Status_Dimension_ID
, MaintenanceObjectContract_MaterialCostsCovered
, MaintenanceObjectContract_LaborCostsCovered
, MaintenanceObjectContract_ExpensesCovered
FROM terpMaintenanceObjectsContracts
JOIN terpSalesDocuments ON SalesDocument_ID = MaintenanceObjectContract_SalesDocument_ID
WHERE MaintenanceObjectContract_MaintenanceObject_ID = {maintenanceObjectId}
AND MaintenanceObjectContract_ValidFrom <= {BusinessProperty.GetTimeStamp(date, DateFormat.GeneralDate)}
AND (MaintenanceObjectContract_ValidUntil IS NULL OR MaintenanceObjectContract_ValidUntil >= {BusinessProperty.GetTimeStamp(date, DateFormat.GeneralDate)})");
            // Each record pairs the contract's conditions with its edit status, which is checked
            // below.
            var records = portal.GetTable(sql)
                .GetTableRows()
                .Select(r => (new ContractConditions
                    {
                        ContractId = r.AsInt64("SalesDocument_ID"),
                        ContractNumber = r.AsInt32("SalesDocument_Number"),
                        ProjectId = r.AsInt64("SalesDocument_Project_ID"),
                        MaterialCostsCovered = r.AsBoolean("MaintenanceObjectContract_MaterialCostsCovered"),
                        LaborCostsCovered = r.AsBoolean("MaintenanceObjectContract_LaborCostsCovered"),
                        ExpensesCovered = r.AsBoolean("MaintenanceObjectContract_ExpensesCovered")},
                    r.AsInt64("SalesDocument_Edit_Status_Dimension_ID")))
                .ToList();
            // No valid contract at all, so the occurrence cannot be generated.
            if (!records.Any())
            {
                trace.Error1(
                    $"Cannot generate service order for maintenance object [{maintenanceObjectId}]"
                    + $" on [{date:yyyy-MM-dd}]. No contract is found.");
                throw new LocalizableException(
                    "ValidationRule.MaintenanceRepair.ServiceGenerator.Conditions",
                    "There are no conditions for generating!");
            }

            // Several valid contracts are only logged, and processing continues with the selection
            // below.
            if (records.Count > 1)
            {
                trace.Warning1(
                    $"Found multiple active conditions for maintenance object [{maintenanceObjectId}]"
                    + $" on [{date:yyyy-MM-dd}]");
            }

            // Takes the first released contract in result order; the query has no ORDER BY. With
            // no released contract, the default tuple gives null conditions.
            var conditions = records.FirstOrDefault(x => x.Item2 == Constants.Sales.Dimensions.EditStatusReleased.Id).Item1;
            if (conditions == null)
            {
                // The error reports the first record's status, even when several contracts were
                // found.
                trace.Error1(
                    $"Cannot generate service order for maintenance object [{maintenanceObjectId}]"
                    + $" on [{date:yyyy-MM-dd}]. Contract [{records.First().Item1.ContractNumber}] has status"
                    + $" [{portal.Cache.GetItemTextMedium(records.First().Item2)}],"
                    + $" expected status [{Constants.Sales.Dimensions.EditStatusReleased.Id}]");
                throw new LocalizableException(
                    "ValidationRule.MaintenanceRepair.ServiceGenerator.Condition.EditStatus",
                    "The contract should be in Released state!");
            }

            // A contract without a project is rejected, because the case and the Service and
            // Expense items created later take their project from it.
            if (conditions.ProjectId == 0)
            {
                trace.Error1(
                    $"Cannot generate service order for maintenance object [{maintenanceObjectId}]"
                    + $" on [{date:yyyy-MM-dd}]. Contract [{conditions.ContractNumber}] has no project assigned");
                throw new LocalizableException(
                    "ValidationRule.MaintenanceRepair.ServiceGenerator.Condition.Project",
                    $"The contract has no project to generate!");
            }

            return conditions;
        }
        
        /// <summary>
        /// Shared by all instances for the log messages written in this class.
        /// </summary>
        protected static readonly TraceSource trace = new TraceSource("Business.CustomerService");
    }
}
