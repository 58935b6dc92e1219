/*
 * Manages a sales contract that owns a series of dated child versions, listed in a tree grid on
 * its form. Saving the contract copies its shared properties onto every stored version within the
 * same database script. Adding, deleting or re-dating a version follows one pattern: a
 * ContractVersionUpdateCalculator works out which versions change, an IInvoiceValidation asserts
 * that the affected debtor documents allow it, and then creates or date updates are queued in one
 * transactional script and executed at the end. Server events about versions refresh the preview,
 * and the preview report runs against the version valid today or the next one to start.
 */
using System;
using System.Collections;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BusinessSuite.Reports;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls;
using Nortavex.Controls.Scheduler;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Versioned contract can contain multiple child contract versions.
    /// Contract shows grid with versions.
    /// Multiple versions will contain similar data besides prices, sales tax ids and modified text positions.
    /// If such data is changed in one version, then it is updated in all versions.
    /// </summary>
    public class VersionedContract : ContractBase
    {
        /// <summary>
        /// Name of the versions tree grid; events are matched against it, and Host looks it up by
        /// this name to read the selected version.
        /// </summary>
        protected const string TreeGridVersionsName = "TGVersions";
        /// <summary>
        /// Menu keys registered in OnCreate, put into the grid's row context menu and dispatched in
        /// OnMenuItemClick.
        /// </summary>
        protected const string SetVersionStartDateMenuKey = "SetVersionStartDate";
        protected const string CreateDifferentialDocumentMenuKey = "CreateDifferentialDocument";

        /// <summary>
        /// Cached count of accounting-relevant lines across the contract's versions; a negative
        /// value means unknown, and SetReadOnly resets it to -1.
        /// </summary>
        private int versionsPositionsCountValue;

        /// <summary>
        /// Resolved from ContainerFactory on every access rather than stored.
        /// </summary>
        protected IContractVersionRepository VersionRepository => ContainerFactory.GetItem<IContractVersionRepository>();

        /// <summary>
        /// Keeps every stored version in step with the contract's shared data by queueing a copy
        /// and save for each into dbs. Nothing is written until the caller executes the script.
        /// </summary>
        private void CopyPropertiesToAllVersions(DBScript dbs)
        {
            // An unsaved contract has no ID for versions to reference, so there is nothing to
            // copy.
            if (ID == 0)
            {
                return;
            }
            
            var versionIds = VersionRepository
                .LoadAllVersions(ID)
                .Select(v => v.VersionId)
                .ToList();

            if (!versionIds.Any())
            {
                return;
            }

            foreach (var versionId in versionIds)
            {
                var version = (ContractVersion)OpenItem(versionId, BusinessItem.OpenStyle.Normal, null);

                // The finally block closes the version even when the copy or save throws, so no
                // opened item is left behind.
                try
                {
                    version.CopyContractProperties(this);
                    version.SaveAndCloseToDBScript(dbs, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(version);
                }
            }
        }

        /// <summary>
        /// Opens a single version by its ID and queues its new start and end dates from the info
        /// into dbs.
        /// </summary>
        private void UpdateVersionDates(DBScript dbs, ContractVersionInfo versionDates)
        {
            var version = (ContractVersion)Portal.OpenItem(versionDates.VersionId, Nortavex.Business.Constants.Sales.Objects.ContractVersion.Id, BusinessItem.OpenStyle.Normal);

            try
            {
                version.SetVersionDates(versionDates);
                version.SaveAndCloseToDBScript(dbs, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(version);
            }
        }

        /// <summary>
        /// Queues a new version: it is linked to this contract, given its dates, filled with the
        /// contract's shared properties and saved. If previousVersion is given, a conversion from
        /// that earlier version's ID writes into the new one, recalculating prices and tax codes as
        /// requested. The first version has no predecessor, so it gets only the copied properties.
        /// </summary>
        protected virtual void CreateVersion(DBScript dbs, ContractVersionInfo version, ContractVersionInfo previousVersion, bool recalculatePrices, bool updateTaxcodes)
        {
            var versionBase = Portal.CreateTypedItem<ContractVersion>(Nortavex.Business.Constants.Sales.Objects.ContractVersion.Guid);
            
            try
            {
                versionBase.SetContract(ID);
                versionBase.SetVersionDates(version);
                versionBase.CopyContractProperties(this);
                versionBase.SaveToDBScript(dbs, false);

                // The new version is saved into the script before the conversion runs and is
                // closed only afterwards.
                if (previousVersion != null)
                {
                    var conversion = new CreateContractVersionConversion(Portal, versionBase, recalculatePrices, updateTaxcodes);
                    conversion.ConvertDocumentsToDbs(new[] { previousVersion.VersionId }, null, null, dbs);
                }

                versionBase.CloseToDBScript(dbs);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(versionBase);
            }
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            // Registered here and put into the versions grid's row context menu in OnControlEvent.
            Menus.Add(SetVersionStartDateMenuKey, "DateStart", "ClbCalendarDateTime");
            Menus.Add(CreateDifferentialDocumentMenuKey, "CreateDifferentialInvoice", "logsalesinvoice");
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);
            // Runs after the base save so the version copies land in the same script as the
            // contract's own changes.
            CopyPropertiesToAllVersions(dbs);
        }

        protected override void OnServerEventItemUpdated(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemUpdated(ItemID, boi);

            // Only version changes matter here. SetReadOnly also clears the cached position count,
            // and Invoke runs the preview on the thread that owns the preview form.
            if (boi.ID == Nortavex.Business.Constants.Sales.Objects.ContractVersion.Id)
            {
                SetReadOnly();

                if (Visible)
                {
                    Host.PreviewHost.GetForm.Invoke(new MethodInvoker(() => GeneratePreview()));
                }
            }
        }

        protected override void OnServerEventItemCreated(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemCreated(ItemID, boi);

            // A new version refreshes the preview, but unlike an update it does not reset the
            // position cache.
            if (boi.ID == Nortavex.Business.Constants.Sales.Objects.ContractVersion.Id && Visible)
            {
                Host.PreviewHost.GetForm.Invoke(new MethodInvoker(() => GeneratePreview()));
            }
        }

        protected override void SetReadOnly()
        {
            // Clearing the cache first makes the next HasPositions read query the database again.
            ResetHasPositions();
            base.SetReadOnly();
        }

        private void ResetHasPositions()
        {
            System.Threading.Interlocked.Exchange(ref versionsPositionsCountValue, -1);
        }

        /// <summary>
        /// Counts accounting-relevant lines on all sales documents whose Abo reference points at
        /// this contract, and caches the result. For example, with the cache at -1 and a query
        /// result of 3, the field becomes 3 and true is returned; later reads return true without
        /// SQL until SetReadOnly resets the cache.
        /// </summary>
        protected override bool HasPositions
        {
            get
            {
                // An unsaved contract cannot have version documents.
                if (ID == 0)
                {
                    return false;
                }

                var hasPositions = versionsPositionsCountValue;

                if (hasPositions >= 0)
                {
                    return hasPositions > 0;
                }

                // Only numeric values are interpolated: the contract ID and the member IDs of the
                // accounting-relevant line group.
                var sql = $@"SELECT COUNT(1)
FROM terpSalesDocuments
JOIN terpSalesDocumentsItems ON SalesDocumentItem_SalesDocument_ID = SalesDocument_ID
WHERE SalesDocument_Abo_SalesDocument_ID = {ID}
AND SalesDocumentItem_BOID IN ({string.Join(",", Nortavex.Business.Constants.Sales.Groups.AccountingRelevantLines.MemberIds)})";

                hasPositions = Convert.ToInt32(Portal.GetSQLValue(sql));
                System.Threading.Interlocked.Exchange(ref versionsPositionsCountValue, hasPositions);

                return hasPositions > 0;
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // Events from other controls go straight to the base handler at the end.
            if (sender.Name == TreeGridVersionsName)
            {
                var treeGrid = (TreeGrid)sender;

                if (e.Name == "MenuItem.NewItem")
                {
                    // Marks the event handled so the grid's own new and delete handling is
                    // replaced by the version logic.
                    e.Handled = true;
                    OnTreeGridVersionsNewItemClick(treeGrid);
                }
                else if (e.Name == "MenuItem.DeleteItem")
                {
                    e.Handled = true;
                    OnTreeGridVersionsDeleteItemClick(treeGrid);
                }
                else if (e is TreeGrid.OnShowContextMenu context && !context.IsLink)
                {
                    var menu = new MenuBar();
                    menu.Add(Menus[SetVersionStartDateMenuKey]);
                    menu.Add(Menus[CreateDifferentialDocumentMenuKey]);
                    treeGrid.RowContextMenu = menu;
                    e.Handled = true;
                }
            }

            // The base handler is called for every event, including the ones handled above.
            base.OnControlEvent(sender, e);
        }

        private void OnTreeGridVersionsNewItemClick(TreeGrid treeGrid)
        {
            // AddVersion rejects an unsaved contract, so a failed or cancelled save stops here.
            if (!Save())
            {
                return;
            }

            // The suggested start is today, except for the first version, which defaults to the
            // contract's own start date.
            var dateStart = DateTime.Today;

            if (treeGrid.InnerTable.RowCount == 0)
            {
                dateStart = Properties["SalesDocument_DateStart"].ValueAsDateTime;
            }

            var createVersionDialog = CreateTypedItem<CreateContractVersionDialog>(Nortavex.Business.Constants.Sales.Objects.CreateContractVersionDialog.Guid);

            createVersionDialog.SetDateStart(dateStart);
            createVersionDialog.SetRecalculatePrices(true);
            createVersionDialog.SetUpdateTaxcodes(true);

            if (createVersionDialog.ShowDialog() == BusinessItem.BW2DialogResult.OK)
            {
                AddVersion(createVersionDialog.DateStart, createVersionDialog.RecalculatePrices, createVersionDialog.UpdateTaxcodes);
            }
        }

        private void OnTreeGridVersionsDeleteItemClick(TreeGrid treeGrid)
        {
            // An ID of 0 means no row is selected.
            if (treeGrid.SelectedItemID == 0)
            {
                return;
            }

            // The prompt defaults to Yes; answering No leaves the version in place.
            if (Ask(YesNoResult.Yes, "BW2ItemDeletePrompt", "Prime") == YesNoResult.No)
            {
                return;
            }

            DeleteVersion(treeGrid.SelectedItemID);
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);

            if (Key == SetVersionStartDateMenuKey)
            {
                // Null means the user left the date dialog without confirming.
                DateTime? userInputStartDate = GetUserInputStartDate(DateTime.Today);

                if (userInputStartDate != null)
                {
                    var versionId = Host[TreeGridVersionsName].SelectedItemID;
                    SetVersionStartDate(versionId, userInputStartDate.Value);
                }
            }
            else if (Key == CreateDifferentialDocumentMenuKey)
            {
                var versionId = Host[TreeGridVersionsName].SelectedItemID;
                CreateDifferentialDocument(versionId);
            }
        }

        /// <summary>
        /// For the chosen version, computes how each debtor document differs from the previous
        /// version and lists them in a period selection dialog. A differential document dated today
        /// is then created for each invoice the user selects. Single throws unless exactly one of
        /// the contract's versions has this ID.
        /// </summary>
        private void CreateDifferentialDocument(long versionId)
        {
            var repository = VersionRepository;
            var calculator = new DebtorDocumentDifferenceCalculator(
                repository,
                ContainerFactory.GetItem<Business.ICurrencyCalculator>().GetAccountingAmountRoundingRule(CurrencyId),
                new LocalizableMessageTranslator(Portal)
            );

            var version = repository
                .LoadAllVersions(ID)
                .Where(v => v.VersionId == versionId)
                .Single();

            var documents = calculator.CreateDifferencesToPreviousVersion(version);

            var dialog = (InvoicePeriodSelectionDialog)CreateItem(Nortavex.Business.Constants.Sales.Objects.SelectDifferentialInvoicePeriodDialog.Guid);

            foreach (var document in documents)
            {
                // The third argument is true when the document has no difference.
                dialog.AddInvoicePeriodModel(
                    document.Document.DocumentId,
                    document.Document.Period,
                    document.Difference == null,
                    document.DifferentialDocumentAmount
                );
            }

            if (dialog.ShowDialog() != BusinessItem.BW2DialogResult.OK)
            {
                return;
            }

            foreach (var invoiceId in dialog.SelectedInvoiceIds)
            {
                var item = documents
                    .Where(d => d.Document.DocumentId == invoiceId)
                    .Single();

                // Only invoices may get a differential document; a selected credit note throws and
                // stops the loop.
                if (item.Document.DocumentType == ContractDebtorDocumentType.CreditNote)
                {
                    throw new InvalidOperationException("Differential document can be created only for invoices");
                }

                var diffConversion = new ContractVersionToDifferentialDocumentConversion(
                    Portal,
                    item.Difference,
                    item.Document.ActualInvoices,
                    DateTime.Today,
                    item.Document.Period,
                    version.StartDate,
                    item.DifferentialDocumentAmount < 0
                );

                diffConversion.CreateDifferentialDocument();
            }
        }

        /// <summary>
        /// Returns null unless the view's Action runs, because only that callback assigns the date.
        /// A suggestion of DateTime.MinValue is replaced by today.
        /// </summary>
        private DateTime? GetUserInputStartDate(DateTime suggestedDate)
        {
            DateTime? date = null;
            var view = ContainerFactory.GetItem<IStartView>();

            view.Init(
                new StartViewModel
                {
                    Layout = new StartViewModelLayout
                    {
                        Title = GetCaptionByKey("DateStart"),
                        BackColor = Host.Container.Backcolor,
                        OkCaption = GetCaptionByKey("OK"),
                        CancelCaption = GetCaptionByKey("Cancel"),
                        StartCaption = GetCaptionByKey("DateStart"),
                        EditMask = "d",
                        MinValue = DateTime.MinValue
                    },
                    Item = new StartViewModelItem { Start = suggestedDate == DateTime.MinValue ? DateTime.Today : suggestedDate },
                    Action = item => date = item.Start
                }
            );

            view.ShowModal();
            return date;
        }

        /// <summary>
        /// Uses interactive validation, which receives this contract.
        /// </summary>
        public void AddVersion(DateTime startDate, bool recalculatePrices, bool updateTaxcodes)
        {
            AddVersion(startDate, recalculatePrices, updateTaxcodes, new InteractiveInvoiceValidation(this));
        }

        /// <summary>
        /// Rejects unsaved and read-only contracts, then applies the calculator's changes in
        /// start-date order. A new entry takes the entry just before it in that sorted list as its
        /// predecessor. For example, if the list holds a January version with a changed end date
        /// followed by a new April version, the April version is converted from the January one.
        /// </summary>
        public void AddVersion(DateTime startDate, bool recalculatePrices, bool updateTaxcodes, IInvoiceValidation invoiceValidation)
        {
            if (ID == 0)
            {
                throw new BW2CancelledException("Versions can be added only to existing contracts");
            }

            if (ReadOnly)
            {
                throw new BW2CancelledException("Versions can be added only to a contract in processing");
            }

            var updateCalculator = new ContractVersionUpdateCalculator(VersionRepository);

            var versionUpdates = updateCalculator
                .AddVersion(ID, startDate)
                .OrderBy(v => v.Modified.StartDate)
                .ToList();

            // Validation runs before anything is queued, so a failed assertion writes nothing.
            invoiceValidation.Assert(updateCalculator.GetAffectedDebtorDocuments(versionUpdates));

            // All creates and date updates share one transactional script and are committed
            // together by Execute.
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                for (int i = 0; i < versionUpdates.Count; i++)
                {
                    var versionUpdate = versionUpdates[i];

                    if (versionUpdate.IsNew)
                    {
                        // The first entry in the list has no predecessor in it.
                        var previousVersion = i > 0 ? versionUpdates[i - 1].Modified : null;
                        CreateVersion(dbs, versionUpdate.Modified, previousVersion, recalculatePrices, updateTaxcodes);
                    }
                    else
                    {
                        UpdateVersionDates(dbs, versionUpdate.Modified);
                    }
                }

                dbs.Execute();
            }
        }

        public void DeleteVersion(long versionId)
        {
            DeleteVersion(versionId, new InteractiveInvoiceValidation(this));
        }

        /// <summary>
        /// Deletes the version and queues the date changes the calculator returns for the remaining
        /// versions. Both happen in one script that begins a transaction and commits it on Execute.
        /// </summary>
        public void DeleteVersion(long versionId, IInvoiceValidation invoiceValidation)
        {
            var updateCalculator = new ContractVersionUpdateCalculator(VersionRepository);
            var versionUpdates = updateCalculator.DeleteVersion(ID, versionId);

            invoiceValidation.Assert(updateCalculator.GetAffectedDebtorDocuments(versionUpdates));

            using (var dbs = Portal.CreateDBScript())
            {
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();
                var info = Portal.CreateDeleteInfo(null);
                info.DeleteItem(versionId, Nortavex.Business.Constants.Sales.Objects.ContractVersion.Id);
                Portal.PerformDeleteInfo(info, dbs);

                foreach (var versionUpdate in versionUpdates)
                {
                    UpdateVersionDates(dbs, versionUpdate.Modified);
                }

                dbs.Execute();
            }
        }

        public void SetVersionStartDate(long versionId, DateTime startDate)
        {
            SetVersionStartDate(versionId, startDate, new InteractiveInvoiceValidation(this));
        }

        /// <summary>
        /// Moves one version's start date; the calculator returns every version whose dates change
        /// as a result, and all of them are written in one transaction.
        /// </summary>
        public void SetVersionStartDate(long versionId, DateTime startDate, IInvoiceValidation invoiceValidation)
        {
            var updateCalculator = new ContractVersionUpdateCalculator(VersionRepository);
            var versionUpdates = updateCalculator.SetVersionStartDate(ID, versionId, startDate);

            invoiceValidation.Assert(updateCalculator.GetAffectedDebtorDocuments(versionUpdates));

            using (var dbs = Portal.CreateDBScript())
            {
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                foreach (var versionUpdate in versionUpdates)
                {
                    UpdateVersionDates(dbs, versionUpdate.Modified);
                }

                dbs.Execute();
            }
        }

        /// <summary>
        /// Returns null when there is no default report, when no version is current or upcoming, or
        /// when running the report throws.
        /// </summary>
        public override ReportEngine CreatePreviewReportEngine()
        {
            var reportId = GetDefaultReportID();

            if (reportId == 0)
            {
                return null;
            }

            // The valid version is the earliest-starting one that has no end date or ends today or
            // later: the one valid today, or else the next one to start.
            var currentVersionId = VersionRepository.LoadAllVersions(ID)
                 .Where(v => v.EndDate == null || v.EndDate >= DateTime.Today)
                 .OrderBy(v => v.StartDate)
                 .Select(v => v.VersionId)
                 .FirstOrDefault();

            // FirstOrDefault yields 0 when no version qualifies.
            if (currentVersionId == 0)
            {
                return null;
            }

            var currentVersion = OpenTypedItem<ContractVersion>(currentVersionId);
           
            try
            {
                var reportEngine = new ReportEngine(currentVersion, reportId);
                try
                {
                    reportEngine.RunReport();
                }
                catch
                {
                    reportEngine?.Dispose();
                    reportEngine = null;
                }
                return reportEngine;
            }
            finally
            {
                // The version is closed in every case, including when an engine is returned.
                CloseItemIfOpen(currentVersion);
            }
        }
    }
}
