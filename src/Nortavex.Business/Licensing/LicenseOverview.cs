/*
 * Backs a license overview form: it shows the installed license key, keeps track of the local
 * license contracts in the active, in-process, released and waiting statuses, and drives two
 * spreadsheet controls and a set of menus from those contract ids. UpdateContractIdsAndAmounts is
 * the one place that recomputes the ids and totals from the database. Property-change handlers
 * react to id changes by enabling menus and reloading spreadsheets, and server item events trigger
 * the recompute. Calls to the license contract service first obtain a token through AuthAsync or
 * Auth, which prompt for credentials until logon succeeds, and retry once with a fresh token on
 * AuthenticationException. Contract creation, loading and deletion are written through database
 * scripts that each run in one transaction.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using OblaTec.BW2Browser.Controls;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Projects.Campaigns;
using Nortavex.Business.License;
using Nortavex.Business.Licensing.LicenseContractRepresentation;
using Nortavex.Controls.SpreadSheet;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Licensing {
    /// <summary>
    /// This is the specific class for business object LicenseOverview
    /// </summary>
    public class LicenseOverview : BusinessSuiteBase, ILicensePriceProvider {
        /// <summary>
        /// Shared trace source for errors that are logged rather than shown, such as duplicate
        /// contracts per status or failed background loads.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.Licensing");
        /// <summary>
        /// Control names looked up in the host layout by OnLayout, the spreadsheet init and update
        /// methods, printing, saving and the CellChanged handler; they must match the layout or
        /// those steps silently do nothing or fail on a null control.
        /// </summary>
        private const string InProcessContractSpreadsheetName = "SpreadSheetInProcess";
        private const string ActiveContractSpreadsheetName = "SpreadSheetActive";

        /// <summary>
        /// Logon credentials and token are cached for the life of this object; a null token means
        /// not logged on, and every service call resets it to null on AuthenticationException so
        /// that AuthAsync logs on again.
        /// </summary>
        private string username;
        private System.Security.SecureString password;
        private string token;
        /// <summary>
        /// State of the contract last loaded into the in-process spreadsheet; saving, quantity
        /// rules and price updates all pass it to the representation service, and it is null when
        /// no host, control or contract was available.
        /// </summary>
        private LicenseContractRepresentation.LicenseRepresentationState state;
        /// <summary>
        /// Set from the active spreadsheet load; while true, both the Create and the Modify menu
        /// stay disabled.
        /// </summary>
        private bool activeContractContainsOutdatedPackages;

        /// <summary>
        /// The four contract ids are read from runtime properties, where 0 means no contract in
        /// that status; they are written only through UpdateContractIdsAndAmounts.
        /// </summary>
        protected long ActiveContractId => Properties["Runtime_ActiveContract_ID"].ValueAsInt64;
        protected long InProcessContractId => Properties["Runtime_InProcessContract_ID"].ValueAsInt64;
        protected long ReleasedContractId => Properties["Runtime_ReleasedContract_ID"].ValueAsInt64;
        protected long WaitingContractId => Properties["Runtime_WaitingContract_ID"].ValueAsInt64;

        /// <summary>
        /// Called when the item was created.
        /// </summary>
        protected override void OnCreate() {
            base.OnCreate();

            // Menus are registered before the id properties are filled, because the change handler
            // for those ids enables menu items by key.
            InitContractActionMenus();
            InitCurrentLicenseKeyInfo();
            InitContractIdProperties();
        }

        /// <summary>
        /// Declares the runtime-only id, currency and total properties, then fills them once from
        /// the database.
        /// </summary>
        private void InitContractIdProperties() {
            Properties.Add("Runtime_ActiveContract_ID", BusinessPropertyDataTypeEnum.tInteger);
            Properties.Add("Runtime_InProcessContract_ID", BusinessPropertyDataTypeEnum.tInteger);
            Properties.Add("Runtime_ReleasedContract_ID", BusinessPropertyDataTypeEnum.tInteger);
            Properties.Add("Runtime_WaitingContract_ID", BusinessPropertyDataTypeEnum.tInteger);

            // The request currency and total are shared by the in-process and the released
            // contract, while the active contract has its own pair.
            Properties.Add("Runtime_ActiveContract_Currency", BusinessPropertyDataTypeEnum.tString);
            Properties.Add("Runtime_ContractRequest_Currency", BusinessPropertyDataTypeEnum.tString);
            Properties.Add("Runtime_ActiveContract_TotalAmount", BusinessPropertyDataTypeEnum.tDecimal);
            Properties.Add("Runtime_ContractRequest_TotalAmount", BusinessPropertyDataTypeEnum.tDecimal);

            UpdateContractIdsAndAmounts();
        }

        private void InitContractActionMenus() {
            Menus.Add("CreateLicenseContract", "CreateLicenseContract", "AdmLizenz");
            Menus.Add("ModifyLicenseContract", "ModifyLicenseContract", "AdmLizenz");
            Menus.Add("SendLicenseRequest", "SendLicenseRequest", "AdmLizenz");
            Menus.Add("RevokeLicenseRequest", "RevokeLicenseRequest", "undo");
            Menus.Add("DeleteLicenseRequest", "DeleteLicenseRequest", "delete");
            Menus.Add("SaveLicenseContractInProcess", "Save", "disk");
            Menus.Add("PrintLicenseContract", "Print", "print");
            Menus.Add("PrintLicenseRequest", "Print", "print");
        }

        private void InitCurrentLicenseKeyInfo() {
            // The key values are copied once at creation; nothing later in this class rewrites
            // these Licence properties, not even after a license import.
            LicenseInfo info = ClientLicenseChecker.Instance.LicenseInfo;

            Properties.Add("Runtime_Licence_PortalGuid", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_Licence_PortalGuid"].Value = info.LicensePortalGuid.ToString();

            Properties.Add("Runtime_Licence_MacAddress", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_Licence_MacAddress"].Value = info.LicenseMacAddress;

            Properties.Add("Runtime_Licence_ValidFrom", BusinessPropertyDataTypeEnum.tDate);
            Properties["Runtime_Licence_ValidFrom"].Value = info.ValidFrom;

            Properties.Add("Runtime_Licence_ValidTo", BusinessPropertyDataTypeEnum.tDate);
            Properties["Runtime_Licence_ValidTo"].Value = info.ValidTo;

            Properties.Add("Runtime_Licence_GracePeriod", BusinessPropertyDataTypeEnum.tInteger);
            Properties["Runtime_Licence_GracePeriod"].Value = info.GracePeriodDays;
            Properties.Add("Runtime_Licence_Description", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_Licence_Description"].Value = info.Description;

            Properties.Add("Runtime_Licence_Version", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_Licence_Version"].Value = info.Version;

            Properties.Add("Runtime_Licence_State", BusinessPropertyDataTypeEnum.tString);

            Properties.Add("Runtime_Licence_DatabaseQuota", BusinessPropertyDataTypeEnum.tInteger);
            Properties["Runtime_Licence_DatabaseQuota"].Value = info.DatabaseQuota;

            Properties.Add("Runtime_Licence_DatabaseGraceQuota", BusinessPropertyDataTypeEnum.tInteger);
            Properties["Runtime_Licence_DatabaseGraceQuota"].Value = info.DatabaseGraceQuota;

            Properties.Add("Runtime_Licence_DatabaseQuotaState", BusinessPropertyDataTypeEnum.tString);

            Properties.Add("Runtime_Licence_DevelopmentAllowed", BusinessPropertyDataTypeEnum.tBoolean);
            Properties["Runtime_Licence_DevelopmentAllowed"].Value = info.DevelopmentAllowed;

            // The PortalInfo values describe the running portal and server, next to the Licence
            // values taken from the key.
            Properties.Add("Runtime_PortalInfo_PortalGuid", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_PortalInfo_PortalGuid"].Value = Portal.GUID;

            Properties.Add("Runtime_PortalInfo_MacAddress", BusinessPropertyDataTypeEnum.tString);
            Properties["Runtime_PortalInfo_MacAddress"].Value = info.ServerMacAddress;

            Properties.Add("Runtime_PortalInfo_Name", BusinessPropertyDataTypeEnum.tString);
            // The name is made saveable, and its original value is set equal to the current one,
            // so it starts out unchanged.
            Properties["Runtime_PortalInfo_Name"].MustNotSave = false;
            Properties["Runtime_PortalInfo_Name"].Value = Portal.Name;
            Properties["Runtime_PortalInfo_Name"].OriginalValue = Portal.Name;
        }

        /// <summary>
        /// Rebuilds the four contract ids and the two currency and total pairs from the database;
        /// it is called at creation, after contract creation and import, and on server events.
        /// </summary>
        private void UpdateContractIdsAndAmounts() {
            // Everything is reset first so that a status missing from the query result ends up as
            // 0 or empty rather than keeping an old value.
            Properties["Runtime_ActiveContract_ID"].Value = 0;
            Properties["Runtime_InProcessContract_ID"].Value = 0;
            Properties["Runtime_ReleasedContract_ID"].Value = 0;
            Properties["Runtime_WaitingContract_ID"].Value = 0;

            Properties["Runtime_ActiveContract_TotalAmount"].Value = 0;
            Properties["Runtime_ContractRequest_TotalAmount"].Value = 0;
            Properties["Runtime_ActiveContract_Currency"].Value = string.Empty;
            Properties["Runtime_ContractRequest_Currency"].Value = string.Empty;

            // The first branch sums item amounts per contract, and the UNION ALL branch adds
            // contracts that have no items with a total of 0, so each contract in the four
            // statuses gives exactly one row; for example, contract 7 with items of 10 and 15
            // gives 25, and an empty contract 8 gives 0.
            string query = $@"SELECT SUM(LicenseContractItem_Amount) As LicenseContract_TotalAmount, LicenseContract_ID, LicenseContract_Status_Dimension_ID, LicenseContract_Currency
    FROM terpLicenseContractsItems
    INNER JOIN terpLicenseContracts ON LicenseContractItem_LicenseContract_ID = LicenseContract_ID	
    WHERE LicenseContract_BOID = {Constants.Security.Objects.LicenseContract.Id}
        AND LicenseContract_Status_Dimension_ID IN ( {Constants.Security.Dimensions.LicenseContractStatusActive.Id}, {Constants.Security.Dimensions.LicenseContractStatusInProcess.Id}, {Constants.Security.Dimensions.LicenseContractStatusReleased.Id}, {Constants.Security.Dimensions.LicenseContractStatusWaiting.Id})
    GROUP BY LicenseContract_ID, LicenseContract_Status_Dimension_ID, LicenseContract_Currency 
UNION ALL 
    SELECT 0 As LicenseContract_TotalAmount, LicenseContract_ID, LicenseContract_Status_Dimension_ID, LicenseContract_Currency
    FROM terpLicenseContracts 
    WHERE LicenseContract_BOID = {Constants.Security.Objects.LicenseContract.Id}
        AND LicenseContract_Status_Dimension_ID IN ( {Constants.Security.Dimensions.LicenseContractStatusActive.Id}, {Constants.Security.Dimensions.LicenseContractStatusInProcess.Id}, {Constants.Security.Dimensions.LicenseContractStatusReleased.Id}, {Constants.Security.Dimensions.LicenseContractStatusWaiting.Id})
        AND NOT EXISTS (SELECT TOP 1 1 FROM terpLicenseContractsItems WHERE LicenseContractItem_LicenseContract_ID = LicenseContract_ID	)";
            Table table = Portal.GetTableNoCacheUpdate(query);

            // Rows are taken in the order the query returns them; when two contracts share a
            // status, an error is logged and the later row overwrites the earlier one.
            for (int i = 0; i < table.RowCount; i++) {
                long licenseContactStatusId = table.GetValueAsInt64(i, "LicenseContract_Status_Dimension_ID");
                long licenseContractId = table.GetValueAsInt64(i, "LicenseContract_ID");
                decimal totalAmount = table.GetValueAsDecimal(i, "LicenseContract_TotalAmount");
                string currency = table.GetValueAsString(i, "LicenseContract_Currency");

                if (licenseContactStatusId == Constants.Security.Dimensions.LicenseContractStatusActive.Id) {
                    if (!Properties["Runtime_ActiveContract_ID"].IsEmpty) {
                        ts.Error1("Wrong state. More than one active contract at a time.");
                    }
                    Properties["Runtime_ActiveContract_ID"].Value = licenseContractId;
                    Properties["Runtime_ActiveContract_Currency"].Value = currency;
                    Properties["Runtime_ActiveContract_TotalAmount"].Value = totalAmount;
                }
                else if (licenseContactStatusId == Constants.Security.Dimensions.LicenseContractStatusInProcess.Id || licenseContactStatusId == Constants.Security.Dimensions.LicenseContractStatusReleased.Id) {
                    // Both in-process and released rows write the request currency and total, so
                    // if both exist, the values of whichever row comes last are kept.
                    Properties["Runtime_ContractRequest_Currency"].Value = currency;
                    Properties["Runtime_ContractRequest_TotalAmount"].Value = totalAmount;

                    if (licenseContactStatusId == Constants.Security.Dimensions.LicenseContractStatusReleased.Id) {
                        if (!Properties["Runtime_ReleasedContract_ID"].IsEmpty) {
                            ts.Error1("Wrong state. More than one released contract at a time.");
                        }
                        Properties["Runtime_ReleasedContract_ID"].Value = licenseContractId;
                    }
                    else {
                        if (!Properties["Runtime_InProcessContract_ID"].IsEmpty) {
                            ts.Error1("Wrong state. More than one in process contract at a time.");
                        }
                        Properties["Runtime_InProcessContract_ID"].Value = licenseContractId;
                    }
                }
                else if (licenseContactStatusId == Constants.Security.Dimensions.LicenseContractStatusWaiting.Id) {
                    // Waiting contracts record only their id; their currency and total are not
                    // copied.
                    if (!Properties["Runtime_WaitingContract_ID"].IsEmpty) {
                        ts.Error1("Wrong state. More than one waiting contract at a time.");
                    }
                    Properties["Runtime_WaitingContract_ID"].Value = licenseContractId;
                }
            }
        }

        /// <summary>
        /// Create is possible only when there is no active, in-process or released contract, and
        /// Modify only when there is an active one but no request; waiting contracts affect
        /// neither. For example, active 12 with in-process 0, released 0 and no outdated packages
        /// enables Modify and disables Create.
        /// </summary>
        private void UpdateMenuItemsEnabled() {
            Menus["ModifyLicenseContract"].Enabled = InProcessContractId == 0 && ReleasedContractId == 0 && ActiveContractId != 0 && !activeContractContainsOutdatedPackages;
            Menus["CreateLicenseContract"].Enabled = InProcessContractId == 0 && ReleasedContractId == 0 && ActiveContractId == 0 && !activeContractContainsOutdatedPackages;
            Menus["SaveLicenseContractInProcess"].Enabled = InProcessContractId != 0;
            Menus["SendLicenseRequest"].Enabled = InProcessContractId != 0;
            Menus["DeleteLicenseRequest"].Enabled = InProcessContractId != 0;
            Menus["RevokeLicenseRequest"].Enabled = ReleasedContractId != 0;
            Menus["PrintLicenseContract"].Enabled = ActiveContractId != 0;
            Menus["PrintLicenseRequest"].Enabled = InProcessContractId != 0 || ReleasedContractId != 0;
        }

        /// <summary>
        /// Reacts to changes of the contract id properties; the handler is async void, so an
        /// exception escaping an await is not returned to the caller that set the property.
        /// </summary>
        protected override async void OnPropertyChanged(BusinessProperty sender, object OldValue) {
            base.OnPropertyChanged(sender, OldValue);

            switch (sender.Name) {
                case "Runtime_InProcessContract_ID":
                case "Runtime_ReleasedContract_ID":
                case "Runtime_WaitingContract_ID":
                    // Menus are updated before the reload because the request menus depend only on
                    // ids, not on spreadsheet state.
                    UpdateMenuItemsEnabled();

                    // Without a host form there are no spreadsheets to reload.
                    if (Host == null) {
                        break;
                    }

                    await UpdateInProcessSpreadSheetControl();
                    break;

                case "Runtime_ActiveContract_ID":
                    if (Host != null) {
                        // The active spreadsheet is reloaded before the menus because the reload
                        // sets activeContractContainsOutdatedPackages, which Create and Modify
                        // depend on.
                        await UpdateActiveSpreadSheetControl();
                    }
                    UpdateMenuItemsEnabled();
                    break;
            }
        }

        /// <summary>
        /// Puts the contract menus into the toolbars of the two spreadsheets, each group in a new
        /// toolbar cell; a spreadsheet missing from the layout gets no buttons.
        /// </summary>
        protected override void OnLayout() {
            base.OnLayout();

            Controls.SpreadSheet.SpreadSheetControl ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[ActiveContractSpreadsheetName];
            if (ssc != null) {
                ToolBar toolbar = ssc.ToolBar;
                int cell = toolbar.AddCell(false);
                toolbar.Add(Menus["CreateLicenseContract"], true, cell);
                toolbar.Add(Menus["ModifyLicenseContract"], true, cell);
                toolbar.Add(Menus["PrintLicenseContract"], true, cell);
            }

            ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[InProcessContractSpreadsheetName];
            if (ssc != null) {
                ToolBar toolbar = ssc.ToolBar;
                int cell = toolbar.AddCell(false);

                toolbar.Add(Menus["SaveLicenseContractInProcess"], true, cell);
                toolbar.Add(Menus["SendLicenseRequest"], true, cell);
                toolbar.Add(Menus["RevokeLicenseRequest"], true, cell);
                toolbar.Add(Menus["DeleteLicenseRequest"], true, cell);
                toolbar.Add(Menus["PrintLicenseRequest"], true, cell);
            }
        }

        protected override async void OnLayoutComplete() {
            base.OnLayoutComplete();

            // A local active contract is created from the server's active contract only when none
            // exists locally.
            if (ActiveContractId == 0) {
                await TryExecuteAsync("Failed to load active license contract", async () => {
                    await LoadActiveLicenseContract();
                });
            }

            // A released request is checked against the server, which may move it back to in
            // process or on to waiting.
            if (ReleasedContractId != 0) {
                await TryExecuteAsync("Failed to load license request status", async () => {
                    await LoadLicenseRequestStatus();
                });
            }

            // Headers are hidden before the spreadsheets are filled.
            InitSpreadSheetControl(ActiveContractSpreadsheetName);
            InitSpreadSheetControl(InProcessContractSpreadsheetName);

            // Each load is wrapped separately, so a failure in one is shown or logged and the next
            // step still runs.
            await TryExecuteAsync("Failed to load active license contract spreadsheet", async () => {
                await UpdateActiveSpreadSheetControl();
            });
            await TryExecuteAsync("Failed to load license request spreadsheet", async () => {
                await UpdateInProcessSpreadSheetControl();
            });

            // Menus are set last so they reflect both spreadsheet loads and the outdated-package
            // flag.
            UpdateMenuItemsEnabled();
        }

        /// <summary>
        /// Turns off row and column headers; it does nothing without a host or when the layout
        /// lacks the named control.
        /// </summary>
        private void InitSpreadSheetControl(string spreadsheetControlName) {
            if (Host == null) {
                return;
            }

            Controls.SpreadSheet.SpreadSheetControl ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[spreadsheetControlName];
            if (ssc == null) {
                return;
            }

            SpreadSheetControlSettings settings = new SpreadSheetControlSettings {
                ShowRowHeaders = false,
                ShowColumnHeaders = false
            };

            ssc.ApplySettings(settings);
        }

        private async Task UpdateActiveSpreadSheetControl() {
            LicenseRepresentationState state = await UpdateSpreadSheetControl(ActiveContractSpreadsheetName, ActiveContractId);
            // The flag is false when nothing was loaded, for example when there is no host or no
            // active contract.
            activeContractContainsOutdatedPackages = (state != null && state.ContainsOutdatedPackages);
        }

        /// <summary>
        /// Chooses what the request spreadsheet shows: the in-process contract as editable,
        /// otherwise the released one as read-only, otherwise the waiting one. With in-process 0,
        /// released 0 and waiting 9, contract 9 is shown read-only, because isReadonly was already
        /// set when the in-process id was 0.
        /// </summary>
        private async Task UpdateInProcessSpreadSheetControl() {
            long contractId = InProcessContractId;
            bool isReadonly = false;
            if (contractId == 0) {
                contractId = ReleasedContractId;
                isReadonly = true;
            }
            if (contractId == 0) {
                contractId = WaitingContractId;
            }

            // The returned state is kept for later saves, quantity rules and price updates on this
            // spreadsheet.
            state = await UpdateSpreadSheetControl(InProcessContractSpreadsheetName, contractId, isReadonly);
        }

        /// <summary>
        /// Loads a contract into the named spreadsheet, read-only by default; with id 0 the control
        /// is cleared and disabled and null is returned, as it is when there is no host or control.
        /// </summary>
        private async Task<LicenseContractRepresentation.LicenseRepresentationState> UpdateSpreadSheetControl(string spreadsheetControlName, long contractId, bool isReadonly = true) {
            if (Host == null) {
                return null;
            }

            SpreadSheetControl ssc = (SpreadSheetControl)Host[spreadsheetControlName];
            if (ssc == null) {
                return null;
            }

            if (contractId != 0) {
                ssc.Enabled = true;
                ssc.ReadOnly = isReadonly;

                return await LoadContractSpreadSheet(contractId, ssc);
            }

            ssc.Clear();
            ssc.Enabled = false;
            return null;
        }

        /// <summary>
        /// Requires a host holding the in-process spreadsheet. A start date before the earliest
        /// allowed one is moved forward before saving; for example, a start of yesterday with an
        /// earliest date of tomorrow is set to tomorrow, and the user is told.
        /// </summary>
        private void SaveLicenseContractInProcess() {
            var service = GetLicenseContractRepresentationService();

            var ssc = (SpreadSheetControl)Host[InProcessContractSpreadsheetName];
            var earliestAvailableStartDate = service.GetEarliestAvailableStartDate(ssc, state);
            if (service.GetCurrentStartDate(ssc) < earliestAvailableStartDate) {
                service.SetCurrentStartDate(ssc, earliestAvailableStartDate);
                ShowInformation<IInteractive>("LicenseContractDateUpdated", "Prime", false, null);
            }

            service.SaveContract(this, ssc, InProcessContractId, state);
        }

        private async Task<LicenseRepresentationState> LoadContractSpreadSheet(long contractId, SpreadSheetControl ssc) {
            // ConfigureAwait(true) keeps the continuation on the UI context, because callers touch
            // controls after the load.
            return await GetLicenseContractRepresentationService().LoadContract(ssc, contractId).ConfigureAwait(true);
        }

        /// <summary>
        /// Virtual so that derived classes can supply another service; each call builds a new
        /// service and data loader on the current portal.
        /// </summary>
        protected virtual LicenseContractRepresentationService GetLicenseContractRepresentationService() {
            return new LicenseContractRepresentationService(Portal, new LicenseContractDataLoader(Portal));
        }

        /// <summary>
        /// Never rethrows. A LocalizableException is translated and shown while the form is open
        /// and only logged once it is closed or hostless; any other exception is logged with the
        /// given message.
        /// </summary>
        private async Task TryExecuteAsync(string errorMessage, Func<Task> action) {
            try {
                await action();
            } catch (LocalizableException e) {
                if (IsClosed || Host == null) {
                    ts.Error1(e, errorMessage);
                    return;
                }

                string localizedString = LocalizableMessageTranslator.Translate(e.LocalizableMessage);
                ShowInformation<IInteractive>(localizedString, "Prime", true);

            } catch (Exception e) {
                ts.Error1(e, errorMessage);
            }
        }

        /// <summary>
        /// Each key is tested on its own, and only one of them matches a given click.
        /// </summary>
        protected override async void OnMenuItemClick(string Key, MouseButtons button) {
            base.OnMenuItemClick(Key, button);

            if ("CreateLicenseContract".Equals(Key) ||
                "ModifyLicenseContract".Equals(Key)) {
                // Create and Modify share one path; CreateLicenseContract copies the active
                // contract's quantities when an active contract exists.
                await ExecuteAsInteractiveAsync<IInteractive>(i => CreateLicenseContract()).ConfigureAwait(true);
            }

            if ("SaveLicenseContractInProcess".Equals(Key)) {
                SaveLicenseContractInProcess();
            }

            if ("DeleteLicenseRequest".Equals(Key)) {
                await TryExecuteAsync("Failed to delete license request", async () => {
                    // The draft is removed first, so its packages become unreferenced and are
                    // deleted in the next step.
                    DeleteLicenseContractIfExists(InProcessContractId);
                    await DeleteUnreferencedPackages();
                });
            }

            if ("SendLicenseRequest".Equals(Key)) {
                Controls.SpreadSheet.SpreadSheetControl ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[InProcessContractSpreadsheetName];
                // Unsaved edits lead to a save prompt; cancelling throws BW2CancelledException,
                // which stops the send before the contract is opened.
                if (ssc != null && ssc.Modified) {
                    CheckOnProcessSpreadsheetIsSaved();
                }

                long licenseContractId = InProcessContractId;
                LicenseContract licenseContract = null;
                try {
                    // The contract item performs the send itself; the finally block closes it
                    // whether or not the send succeeds.
                    licenseContract = (LicenseContract)OpenItem(licenseContractId, OpenStyle.Normal);
                    await ExecuteAsInteractiveAsync<IInteractive>(i => licenseContract.SendLicenseRequest()).ConfigureAwait(true);
                } finally {
                    if (!IsNullOrClosed(licenseContract)) {
                        licenseContract.Close();
                    }
                }
            }

            if ("RevokeLicenseRequest".Equals(Key)) {

                // Revoking applies to the released contract, the one that was sent.
                long licenseContractId = ReleasedContractId;
                LicenseContract licenseContract = null;
                try {
                    licenseContract = (LicenseContract)OpenItem(licenseContractId, OpenStyle.Normal);
                    await ExecuteAsInteractiveAsync<IInteractive>(i => licenseContract.RevokeLicenseRequest()).ConfigureAwait(true);
                } finally {
                    if (!IsNullOrClosed(licenseContract)) {
                        licenseContract.Close();
                    }
                }
            }

            if ("PrintLicenseContract".Equals(Key)) {
                PrintLicenseContract(ActiveContractSpreadsheetName);
            }

            if ("PrintLicenseRequest".Equals(Key)) {
                PrintLicenseContract(InProcessContractSpreadsheetName);
            }

        }

        private void CheckOnProcessSpreadsheetIsSaved() {
            // The result starts as Cancel, so if the interactive callback does not set it, the
            // send is cancelled.
            var yesNoCancelResult = OkCancelResult.Cancel;
            ExecuteAsInteractive<IInteractive>(i => {
                yesNoCancelResult = i.Ask(
                    new AskInformationInfo<OkCancelResult> {
                        Message = "ItemChangedSave",
                        Title = "ItemSave"
                    });
            });
            switch (yesNoCancelResult) {
                case OkCancelResult.Cancel:
                    throw new BW2CancelledException("UserCancelled");
                // On Ok the draft is saved before sending continues.
                case OkCancelResult.Ok:
                    this.SaveLicenseContractInProcess();
                    break;
            }
        }

        /// <summary>
        /// Prints the named spreadsheet under the caption for "License"; it does nothing when the
        /// control is absent.
        /// </summary>
        private void PrintLicenseContract(string spreadSheetControlName) {
            Controls.SpreadSheet.SpreadSheetControl ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[spreadSheetControlName];
            if (ssc == null) {
                return;
            }

            ssc.DocumentName = GetCaptionByKey("License");
            ssc.Print();
        }

        /// <summary>
        /// Dispatches control events by sender and event name; several independent checks, each
        /// acting on its own control.
        /// </summary>
        protected override async void OnControlEvent(OblaTec.BW2Browser.Forms.Control sender, OblaTec.BW2Browser.Forms.ControlEventArg e) {
            base.OnControlEvent(sender, e);

            if (sender.Name == "ButtonImportPrimeLicense" && e.Name == "Click") {
                ImportPrimeLicense();
            }

            if (sender.Name == "ButtonDeactivateCampaignTargets" && e.Name == "Click") {
                DeactivateCampaignTargets();
            }

            // Each cell edit in the request spreadsheet first applies the quantity rules and then
            // updates the price of the changed item, both using the stored state.
            if ("CellChanged".Equals(e.Name) && InProcessContractSpreadsheetName.Equals(sender.Name)) {
                Controls.SpreadSheet.SpreadSheetControl ssc = (Controls.SpreadSheet.SpreadSheetControl)sender;
                Nortavex.Controls.SpreadSheet.CellChanged cellChanged = (Controls.SpreadSheet.CellChanged)e;
                var service = GetLicenseContractRepresentationService();

                service.ApplyQuantityRules(ssc, state, cellChanged);
                service.UpdateItemPrice(this, ssc, state, cellChanged);
            }

            if ("RefreshingData".Equals(e.Name)) {
                // Both purchased-calls grids are filled from module data when they refresh.
                if ("TGCalsPurchased".Equals(sender.Name)
                    || "TGCalsPurchasedDevelopment".Equals(sender.Name)) {
                    await UpdateCalsPurchasedGrid((sender as OblaTec.BW2Browser.Controls.TreeGrid));
                }

            }
        }

        /// <summary>
        /// Acts only when the grid holds exactly one row whose module id is 0; any other content is
        /// left as loaded, and a null sender is ignored.
        /// </summary>
        async System.Threading.Tasks.Task UpdateCalsPurchasedGrid(OblaTec.BW2Browser.Controls.TreeGrid sender) {
            if (sender == null) {
                return;
            }

            var tb = sender.InnerTable;

            if (tb.RowCount != 1
                || tb.GetValueAsInt64(0, "Module_Dimension_ID") != 0) {
                return;
            }

            var service = new LicenseModuleService(this.Portal);
            var models = await service.LoadModuleData();

            // The inner table is rewritten first, then the grid redraws from it locally.
            UpdateCalsPurchasedGrid(tb, models);

            sender.RefreshDataLocal();
        }

        /// <summary>
        /// Replaces all rows of the table with one row per module, filling number, id, maximum and
        /// in-use calls; an empty sequence leaves the table empty.
        /// </summary>
        void UpdateCalsPurchasedGrid(OblaTec.BW2Browser.Tools.Table tb, IEnumerable<LicenseModuleData> datas) {
            tb.DeleteAllRows();

            foreach (var md in datas) {
                tb.Rows.Add(1);
                var ri = tb.RowCount - 1;
                tb.SetValue(ri, "ModuleNumber", md.ModuleNumber);
                tb.SetValue(ri, "Module_Dimension_ID", md.ModuleId);
                tb.SetValue(ri, "MaxCalls", md.MaxCalls);
                tb.SetValue(ri, "CallsInUse", md.CallsInUse);
            }
        }

        /// <summary>
        /// Lets the user choose one existing .lic file; closing the dialog without OK leaves
        /// everything unchanged.
        /// </summary>
        private void ImportPrimeLicense() {
            var openFileDialog = new OpenFileDialog {
                CheckFileExists = true,
                CheckPathExists = true,
                DereferenceLinks = true,
                Filter = "License Files (*.lic)|*.lic",
                Multiselect = false
            };

            if (openFileDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) {
                return;
            }

            ExecuteAsInteractiveAsync<IInteractive>(async interactive => {
                StreamReader streamReader = null;
                try {
                    streamReader = new StreamReader(System.IO.File.OpenRead(openFileDialog.FileName));
                    var fileContent = streamReader.ReadToEnd();

                    // This local state is the license validation state and hides the spreadsheet
                    // state field inside the lambda; only Valid and InGracePeriod count as a
                    // successful import.
                    var state = OblaTec.BW2Browser.ClientLicenseChecker.Instance.UploadLicense(fileContent);
                    if (state != LicenseState.Valid && state != LicenseState.InGracePeriod) {
                        throw new LicenseException("The file has not been imported, because license validation indicated the following state: "
                                                       + Enum.GetName(typeof(LicenseState), state) + ". Check web server log for detailed information.");
                    }

                    interactive.ShowInformation(new ShowInformationInfo { Message = "LicenseImportedConfirmation", Title = "Information" });
                } catch (Exception ex) {
                    // Any failure, including the validation failure above, is rethrown as one
                    // exception carrying the translated message, and the reader is closed in the
                    // finally block.
                    throw new OblaTec.BW2Global.BW2Exception(string.Format(this.GetCaptionByKey("CannotImportLicenseFile"), ex.Message));
                } finally {
                    if (streamReader != null) {
                        streamReader.Close();
                    }
                }
                // Contracts are rebuilt only after a successful import, because every failure
                // above leaves the lambda by throwing.
                await UpdateContractsOnLicenseKeyImport();
            });
        }

        /// <summary>
        /// After a new key is imported, all local contracts in the four statuses are deleted,
        /// orphaned packages are removed, the active contract is loaded again from the service and
        /// the ids are recomputed. The first recompute makes the ids current before they are
        /// deleted, and the last one picks up the newly created active contract.
        /// </summary>
        private async Task UpdateContractsOnLicenseKeyImport() {
            try {
                UpdateContractIdsAndAmounts();

                DeleteLicenseContractIfExists(ActiveContractId);
                DeleteLicenseContractIfExists(ReleasedContractId);
                DeleteLicenseContractIfExists(WaitingContractId);
                DeleteLicenseContractIfExists(InProcessContractId);

                await DeleteUnreferencedPackages().ConfigureAwait(true);

                await TryExecuteAsync("Failed to load active license contract", async () => {
                    await LoadActiveLicenseContract();
                });

                UpdateContractIdsAndAmounts();
            } catch (Exception e) {
                ts.Error1(e, "Failed to update existing contracts after license key import");
                // The error is logged here and still rethrown to the import's interactive call.
                throw;
            }
        }

        /// <summary>
        /// An id of 0 means no contract in that status, so nothing is deleted.
        /// </summary>
        private void DeleteLicenseContractIfExists(long licenseContractId) {
            if (licenseContractId == 0) {
                return;
            }

            DeleteLicenseContract(licenseContractId);
        }

        /// <summary>
        /// Deletes one contract through the delete info in its own transaction, committed when the
        /// script executes.
        /// </summary>
        private void DeleteLicenseContract(long licenseContractId) {
            using (OblaTec.BW2Browser.Database.DBScript dbScript = Portal.CreateDBScript()) {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();

                DeleteInfo di = Portal.CreateDeleteInfo();
                di.DeleteItem(licenseContractId, Constants.Security.Objects.LicenseContract.Id);
                Portal.PerformDeleteInfo(di, dbScript);

                dbScript.Execute();
            }
        }

        /// <summary>
        /// Finds packages that no contract item references. The IS NULL filter in the subquery is
        /// needed because in SQL a NOT IN list that contains a null matches no rows.
        /// </summary>
        private async Task DeleteUnreferencedPackages() {
            string query = string.Format(@"SELECT LicensePackage_ID FROM terpLicensePackages
WHERE LicensePackage_BOID = {0}
AND LicensePackage_ID NOT IN
    (SELECT LicenseContractItem_LicensePackage_ID
    FROM terpLicenseContractsItems
WHERE NOT LicenseContractItem_LicensePackage_ID IS NULL)", Constants.Security.Objects.LicensePackage.Id);
            Table userTable = await Portal.GetTableAsync(query).ConfigureAwait(true);

            // Without orphans, no script is built.
            if (userTable.RowCount == 0) {
                return;
            }

            using (OblaTec.BW2Browser.Database.DBScript dbScript = Portal.CreateDBScript()) {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();

                // All orphans are deleted in one transaction, so either all of them or none are
                // removed.
                for (int i = 0; i < userTable.RowCount; i++) {
                    DeleteInfo di = Portal.CreateDeleteInfo();
                    di.DeleteItem(userTable.GetValueAsInt64(i, "LicensePackage_ID"), Constants.Security.Objects.LicensePackage.Id);
                    Portal.PerformDeleteInfo(di, dbScript);
                }
                dbScript.Execute();
            }
        }


        /// <summary>
        /// After the draft is created, the ids are recomputed and the page holding the request
        /// spreadsheet is made active.
        /// </summary>
        private async Task CreateLicenseContract() {
            if (ActiveContractId != 0) {
                // Quantities of the active contract, keyed by the service's package id, become the
                // starting quantities of the new draft.
                var dictionary = (await new LicenseContractUtils(Portal).LoadExistingContractQuantities(Portal, ActiveContractId).ConfigureAwait(true));
                await CreateLicenseContract(dictionary).ConfigureAwait(true);
            } else {
                await CreateLicenseContract(new Dictionary<long, decimal>()).ConfigureAwait(true);
            }

            UpdateContractIdsAndAmounts();
            var ssc = (Controls.SpreadSheet.SpreadSheetControl)Host[InProcessContractSpreadsheetName];
            ssc.Page.Container.SetActivePage(ssc.Page.Key);
        }

        /// <summary>
        /// Create a new LicenseContract in status "In process" and a set of LicenseContractItems.
        /// Initial quantity of all item in spreadsheet will be set to values defined in quantityCorrections and to zero otherwise.
        /// </summary>
        /// <returns>GUID of the created LicenseContract</returns>
        private async Task<string> CreateLicenseContract(Dictionary<long, decimal> quantityCorrections) {
            // Only one in-process draft may exist at a time.
            if (InProcessContractId != 0) {
                throw new LocalizableException("LicenseRequestAlreadyExists", "License request draft is already existing. It's impossible to have more than one.");
            }

            // Packages are refreshed from the service first, so the latest-version rows queried
            // below exist locally.
            await UpdatePackages();

            var info = await GetRequesterInfo().ConfigureAwait(true);

            // Selects the packages of the highest stored package version only.
            var queryDictionary = new Dictionary<string, string> { 
                {"Packages" , string.Format(@"SELECT LicensePackage_ID, LicensePackage_NortavexId
                    FROM terpLicensePackages
                    WHERE LicensePackage_BOID = {0}
                    AND LicensePackage_Version = 
(SELECT MAX(LicensePackage_Version) 
FROM terpLicensePackages
 WHERE LicensePackage_BOID = {1}
)", Constants.Security.Objects.LicensePackage.Id, Constants.Security.Objects.LicensePackage.Id) }
            };
            string guid = null;
            var resultDictionary = await Portal.GetTablesAsync(queryDictionary).ConfigureAwait(true);
            List<long> processedPackageIds = new List<long>();
            using (OblaTec.BW2Browser.Database.DBScript dbScript = Portal.CreateDBScript()) {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();

                var licenseContract = this.CreateItem(Constants.Security.Objects.LicenseContract.Guid);
                licenseContract.Properties["LicenseContract_Status_Dimension_ID"].ManagedValue = Constants.Security.Dimensions.LicenseContractStatusInProcess.Id;
                // The new draft starts tomorrow.
                licenseContract.Properties["LicenseContract_DateFrom"].ManagedValue = DateTime.Today.Date.AddDays(1);
                licenseContract.Properties["LicenseContract_Requester"].ManagedValue = info.Requester;
                licenseContract.Properties["LicenseContract_Version"].ManagedValue = info.Version;
                licenseContract.Properties["LicenseContract_Type"].ManagedValue = info.LicenseType;
                licenseContract.Properties["LicenseContract_SupportType"].ManagedValue = info.SupportType;
                licenseContract.Properties["LicenseContract_Number"].ManagedValue = info.SalesContractNumber;
                licenseContract.Properties["LicenseContract_Currency"].ManagedValue = info.CurrencyCode;

                // The contract is saved to the script before its items, and each item refers to it
                // by a ResolveID on its GUID, resolved when the script executes.
                licenseContract.SaveToDBScript(dbScript);
                guid = licenseContract.GUID;

                for (int rowIndex = 0; rowIndex < resultDictionary["Packages"].RowCount; rowIndex++) {
                    long wnpackageId = resultDictionary["Packages"].GetValueAsInt64(rowIndex, "LicensePackage_NortavexId");
                    var licenseContractItem = licenseContract.CreateItem(Constants.Security.Objects.LicenseContractItem.Guid);

                    licenseContractItem.Properties["LicenseContractItem_LicenseContract_ID"].Value = new ResolveID(licenseContract.GUID);
                    licenseContractItem.Properties["LicenseContractItem_LicensePackage_ID"].Value = resultDictionary["Packages"].GetValueAsInt64(rowIndex, "LicensePackage_Id");
                    licenseContractItem.Properties["LicenseContractItem_Quantity"].Value = 0;

                    // Packages found in the corrections take their quantity and are noted as
                    // migrated; all others keep 0.
                    if (quantityCorrections.ContainsKey(wnpackageId)) {
                        licenseContractItem.Properties["LicenseContractItem_Quantity"].Value = quantityCorrections[wnpackageId];
                        processedPackageIds.Add(wnpackageId);
                    }
                    // The price is fetched from the service synchronously for each package with
                    // the final quantity, so every row is one blocking service call.
                    licenseContractItem.Properties["LicenseContractItem_Price"].Value = GetPackagePrice(wnpackageId, licenseContractItem.Properties["LicenseContractItem_Quantity"].ValueAsInt32);

                    licenseContractItem.SaveAndCloseToDBScript(dbScript);
                }

                licenseContract.CloseToDBScript(dbScript);
                dbScript.Execute();
            }
            // Corrections with no package in the current version are reported by code; for
            // example, corrections for packages 101 and 102 when only 101 exists in the latest
            // version report 102.
            var notProcessedPackages = quantityCorrections.Keys.Except(processedPackageIds);
            if (notProcessedPackages.Any()) {
                var table = Portal.GetTableNoCacheUpdate(@"SELECT LicensePackage_Code
                    FROM terpLicensePackages
                    WHERE LicensePackage_Version = (SELECT MIN(LicensePackage_Version) FROM terpLicensePackages)
                    AND LicensePackage_NortavexID IN (" + string.Join(",", notProcessedPackages) + ")");

                List<string> packageCodes = new List<string>();
                for (int i = 0; i < table.RowCount; i++) {
                    packageCodes.Add(table.GetValueAsString(i, "LicensePackage_Code"));
                }
                LocalizableMessage localizableMessage = new LocalizableMessage("PackageMigrationFailed", "Failed to migrate quantities for packages: [{packages}].");
                localizableMessage.SetString("packages", string.Join(",", packageCodes));
                ShowInformation<IInteractive>(LocalizableMessageTranslator.Translate(localizableMessage), "Prime");
            }
            return guid;

        }

        /// <summary>
        /// Same pattern as the other service calls: make sure there is a token, call the service,
        /// and on AuthenticationException clear the token, log on again and retry once; a second
        /// failure propagates.
        /// </summary>
        private async Task<LicenseContractData> GetActiveLicenseContract() {
            await AuthAsync().ConfigureAwait(true);
            ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

            try {
                return await service.GetActiveLicenseContractAsync(token).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                return await service.GetActiveLicenseContractAsync(token).ConfigureAwait(true);
            }
        }

        /// <summary>
        /// Returns the server's status of the sent license request, with the same one-retry logon
        /// handling.
        /// </summary>
        private async Task<LicenseRequestStatus> GetLicenseRequestStatus() {
            await AuthAsync().ConfigureAwait(true);
            var service = ContainerFactory.GetItem<ILicenseContractClientService>();

            try {
                return await service.GetLicenseRequestStatusAsync(token).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                return await service.GetLicenseRequestStatusAsync(token).ConfigureAwait(true);
            }
        }

        /// <summary>
        /// Creates a local active contract copied from the server's active contract; when the
        /// server returns no contract, nothing is written.
        /// </summary>
        private async Task LoadActiveLicenseContract() {
            var activeContract = await GetActiveLicenseContract();
            if (activeContract == null) {
                return;
            }

            // The package ids are a lazy query over the contract lines, evaluated again at each
            // use below.
            var packages = activeContract.Lines.Select(x => x.PackageId);
            if (packages.Any()) {
                await LoadPackages(packages).ConfigureAwait(true);
            }
            var info = await GetRequesterInfo().ConfigureAwait(true);

            // With no lines, the condition 1=0 keeps the query valid and returns no rows, so the
            // contract is created without items.
            string whereCondition = packages.Any() ? "p1.LicensePackage_NortavexId IN (" + string.Join(",", packages) + ")" : "1=0";
            var queryDictionary = new Dictionary<string, string> { 
                {"Packages" , string.Format(@"SELECT p1.LicensePackage_ID, p1.LicensePackage_NortavexId
                    FROM terpLicensePackages p1
LEFT OUTER JOIN terpLicensePackages p2
ON p1.LicensePackage_NortavexId = p2.LicensePackage_NortavexId AND p1.LicensePackage_Version < p2.LicensePackage_Version
                    WHERE p2.LicensePackage_ID IS NULL
                    AND p1.LicensePackage_BOID = {0}
                    AND {1}", Constants.Security.Objects.LicensePackage.Id, whereCondition) }
            };
            var resultDictionary = await Portal.GetTablesAsync(queryDictionary).ConfigureAwait(true);

            using (OblaTec.BW2Browser.Database.DBScript dbScript = Portal.CreateDBScript()) {
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();
                var licenseContract = this.CreateItem(Constants.Security.Objects.LicenseContract.Guid);
                licenseContract.Properties["LicenseContract_DateFrom"].ManagedValue = activeContract.DateFrom;
                licenseContract.Properties["LicenseContract_Status_Dimension_ID"].ManagedValue = Constants.Security.Dimensions.LicenseContractStatusActive.Id;
                licenseContract.Properties["LicenseContract_Requester"].ManagedValue = info.Requester;
                licenseContract.Properties["LicenseContract_Version"].ManagedValue = info.Version;
                licenseContract.Properties["LicenseContract_Type"].ManagedValue = info.LicenseType;
                // Support type and currency come from the server's active contract, and the other
                // header values from the requester info.
                licenseContract.Properties["LicenseContract_SupportType"].ManagedValue = activeContract.SupportType;
                licenseContract.Properties["LicenseContract_Number"].ManagedValue = info.SalesContractNumber;
                licenseContract.Properties["LicenseContract_Currency"].ManagedValue = activeContract.CurrencyCode;

                licenseContract.SaveToDBScript(dbScript);

                for (int rowIndex = 0; rowIndex < resultDictionary["Packages"].RowCount; rowIndex++) {
                    long code = resultDictionary["Packages"].GetValueAsInt64(rowIndex, "LicensePackage_NortavexId");
                    var licenseContractItem = licenseContract.CreateItem(Constants.Security.Objects.LicenseContractItem.Guid);

                    licenseContractItem.Properties["LicenseContractItem_LicenseContract_ID"].ManagedValue = new ResolveID(licenseContract.GUID);
                    licenseContractItem.Properties["LicenseContractItem_LicensePackage_ID"].ManagedValue = resultDictionary["Packages"].GetValueAsInt64(rowIndex, "LicensePackage_Id");
                    licenseContractItem.Properties["LicenseContractItem_Quantity"].ManagedValue = 0;

                    // Quantity, price and amount are copied from the matching server line;
                    // SingleOrDefault throws if that contract holds two lines for the same
                    // package.
                    var activeContractLine = activeContract.Lines.SingleOrDefault(x => x.PackageId == code);
                    if (activeContractLine != null) {
                        licenseContractItem.Properties["LicenseContractItem_Quantity"].ManagedValue = activeContractLine.Quantity;
                        licenseContractItem.Properties["LicenseContractItem_Price"].ManagedValue = activeContractLine.Price;
                        licenseContractItem.Properties["LicenseContractItem_Amount"].ManagedValue = activeContractLine.Amount;
                    }

                    licenseContractItem.SaveAndCloseToDBScript(dbScript);
                }

                licenseContract.CloseToDBScript(dbScript);
                dbScript.Execute();
            }
        }

        /// <summary>
        /// Completed leaves everything as it is. None means the server has no request, so the
        /// released contract goes back to in process, unless an in-process draft already exists,
        /// which throws. InProcess moves the released contract to waiting. Any other status is
        /// ignored.
        /// </summary>
        private async Task LoadLicenseRequestStatus() {
            var requestStatus = await GetLicenseRequestStatus();
            switch (requestStatus) {
                case LicenseRequestStatus.Completed:
                    return;
                case LicenseRequestStatus.None:
                    if (InProcessContractId != 0) {
                        throw new InvalidOperationException("License request is deleted on server, while client have contracts in [Released] and [In process] statuses");
                    }
                    SetLicenseContractStatus(ReleasedContractId, Constants.Security.Dimensions.LicenseContractStatusInProcess.Id);
                    break;
                case LicenseRequestStatus.InProcess:
                    SetLicenseContractStatus(ReleasedContractId, Constants.Security.Dimensions.LicenseContractStatusWaiting.Id);
                    break;
            }
        }

        /// <summary>
        /// Opens the contract, sets its status and saves it; the finally block closes the item if a
        /// failure left it open.
        /// </summary>
        private void SetLicenseContractStatus(long licenseContractId, long licenseContractStatusId) {
            LicenseContract licenseContract = null;

            try {
                licenseContract = (LicenseContract)OpenItem(licenseContractId, OpenStyle.Normal);
                licenseContract.Properties["LicenseContract_Status_Dimension_ID"].Value = licenseContractStatusId;
                licenseContract.SaveAndClose();
            } finally {
                BusinessItem.CloseItemIfOpen(licenseContract);
            }
        }

        /// <summary>
        /// Loops until a token exists. Missing credentials open the logon dialog, wrong ones are
        /// cleared and reported so that the next pass prompts again, and any other error clears
        /// them and is rethrown; cancelling the dialog ends the loop with BW2CancelledException.
        /// </summary>
        private async Task AuthAsync() {
            while (token == null) {
                if (username == null || password == null) {
                    RequestUsernameAndPassword();
                }

                ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

                try {
                    token = await service.LogonAsync(username, password).ConfigureAwait(true);
                } catch (AuthenticationException) {
                    username = null;
                    password = null;
                    ShowInformation<IInteractive>("InvalidPassword", "InvalidPassword", true);
                } catch (Exception) {
                    username = null;
                    password = null;

                    throw;
                }
            }
        }

        /// <summary>
        /// Synchronous twin of AuthAsync, used by the blocking price lookup.
        /// </summary>
        private void Auth() {
            while (token == null) {
                if (username == null || password == null) {
                    RequestUsernameAndPassword();
                }

                ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

                try {
                    token = service.Logon(username, password);
                } catch (AuthenticationException) {
                    username = null;
                    password = null;
                    ShowInformation<IInteractive>("InvalidPassword", "InvalidPassword", true);
                } catch (Exception) {
                    username = null;
                    password = null;

                    throw;
                }
            }
        }

        /// <summary>
        /// Shows the authentication dialog item and keeps its values; anything but OK throws
        /// BW2CancelledException, and the item is closed in every case.
        /// </summary>
        private void RequestUsernameAndPassword() {
            BusinessItem item = null;

            try {
                item = Portal.CreateItem(Constants.Security.Objects.LicenseRequestAuthentication.Guid);

                if (item.ShowDialog() != BusinessItem.BW2DialogResult.OK) {
                    throw new BW2CancelledException("UserCancelled");
                }

                username = item.Properties["Runtime_Username"].ValueAsString;
                // The password is copied character by character into a SecureString that is then
                // made read-only.
                password = new System.Security.SecureString();
                var stringPassword = item.Properties["Runtime_Password"].ValueAsString;
                for (int i = 0; i < stringPassword.Length; ++i) {
                    char item1 = stringPassword[i];
                    password.AppendChar(item1);
                }
                password.MakeReadOnly();
            } finally {
                CloseItemIfOpen(item);
            }

            if (username == null || password == null) {
                throw new BW2CancelledException("UserCancelled");
            }
        }

        /// <summary>
        /// Load packages with specified ids from web service and store them into client database
        /// </summary>
        /// <param name="packagesIds">Package ids that should be loaded. If set to null the payload will be empty and the method will load all existing packages</param>
        /// <returns></returns>
        private async Task LoadPackages(IEnumerable<long> packagesIds) {
            // Passes the given ids to the package manager, retrying once with a new token when the
            // first attempt fails authentication.
            await AuthAsync().ConfigureAwait(true);
            try {
                var m = new LicenseModuleManager(token, this.Portal);
                await m.UpdatePackages(packagesIds).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                LicenseModuleManager m = new LicenseModuleManager(token, this.Portal);
                await m.UpdatePackages(packagesIds).ConfigureAwait(true);
            }

        }

        /// <summary>
        /// Load packages from web service and store them into client database
        /// </summary>
        private async Task UpdatePackages() {
            // Refreshes all packages without an id filter, with the same one-retry logon handling.
            await AuthAsync().ConfigureAwait(true);
            try {
                LicenseModuleManager m = new LicenseModuleManager(token, this.Portal);
                await m.UpdatePackages().ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                LicenseModuleManager m = new LicenseModuleManager(token, this.Portal);
                await m.UpdatePackages().ConfigureAwait(true);
            }
        }

        /// <summary>
        /// Fetches requester, version, license type, support type, contract number and currency
        /// that are used for new contract headers.
        /// </summary>
        private async Task<LicenseRequesterData> GetRequesterInfo() {
            await AuthAsync().ConfigureAwait(true);
            ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

            try {
                return await service.GetRequesterInfoAsync(token).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                return await service.GetRequesterInfoAsync(token).ConfigureAwait(true);
            }
        }


        /// <summary>
        /// Public price lookup used by the price provider interface and by draft creation; it
        /// blocks on the synchronous logon and service call.
        /// </summary>
        public decimal GetPackagePrice(long packageId, Int32 quantity) {
            Auth();
            ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

            try {
                return service.GetLicensePackagePrice(token, packageId, quantity);
            } catch (AuthenticationException) {
                token = null;
                Auth();

                return service.GetLicensePackagePrice(token, packageId, quantity);
            }
        }

        public async Task SendLicenseRequest(BusinessItem licenseContractBi) {
            await AuthAsync().ConfigureAwait(true);
            ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

            LicenseRequestBuilder builder = new LicenseRequestBuilder(Portal);
            // The contract to send is built from the stored item so it can be compared with the
            // active one.
            var licenseContract = builder.LoadLicenseContract(licenseContractBi.ID);

            if (ActiveContractId != 0) {
                // A request equal to the active contract, that is one comparing as 0, is refused
                // as unchanged.
                if (builder.LoadLicenseContract(ActiveContractId).CompareTo(licenseContract) == 0) {
                    throw new LocalizableException("LicenseContractNotChanged", "No change has been entered.");
                }
            }

            try {
                await service.CreateLicenseRequestAsync(token, licenseContract).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                await service.CreateLicenseRequestAsync(token, licenseContract).ConfigureAwait(true);
            }
        }

        /// <summary>
        /// The id is checked only for zero, after logon, so the user may be asked for credentials
        /// before this error; the service call itself takes only the token and returns the
        /// service's result.
        /// </summary>
        public async Task<bool> RevokeLicenseRequest(long licenseContractId) {
            await AuthAsync().ConfigureAwait(true);
            ILicenseContractClientService service = ContainerFactory.GetItem<ILicenseContractClientService>();

            if (licenseContractId == 0) {
                throw new LocalizableException("LicenseRevokeEmpty", "There is no license contract request to revoke it.");
            }

            try {
                return await service.RevokeLicenseContractRequestAsync(token).ConfigureAwait(true);
            } catch (AuthenticationException) {
                token = null;
                await AuthAsync().ConfigureAwait(true);

                return await service.RevokeLicenseContractRequestAsync(token).ConfigureAwait(true);
            }
        }

        /// <summary>
        /// Deactivate all campaign
        /// </summary>
        /// <remarks>
        /// This operation could lead to locking table terpCampaignTargets
        /// </remarks>
        void DeactivateCampaignTargets() {
            // The question defaults to No, and No cancels the deactivation.
            if (this.Ask<IInteractive>(YesNoResult.No, "DeactivateAllCampaignTargets", "Prime") == YesNoResult.No) {
                return;
            }

            var deactivations = new CampaignTargetDeactivationService(Portal);
            // Runs the deactivation as a cancellable background process that disposes itself, with
            // keep-open options that include the completed-failed case.
            this.ExecuteAsBackgroundProcess<IInteractive>(
                new BackgroundProcessSettings {
                    Title = "DeactivateCampaignTargets",
                    KeepOpenOptions = BackgroundProcessKeepOpenOptions.None | BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed,
                    IsAutoDispose = true,
                    IsAllowCancel = true
                },
                deactivations.DeactivateAllCampaignTargets
            );
        }

        /// <summary>
        /// Server events keep the ids current: creation and deletion matter only for contracts,
        /// while updates also matter for items, because item amounts make up the totals.
        /// </summary>
        protected override void OnServerEventItemCreated(long ItemID, BusinessObjectInfo boi) {
            base.OnServerEventItemCreated(ItemID, boi);

            if (boi.ID == Constants.Security.Objects.LicenseContract.Id) {
                UpdateContractIdsAndAmounts();
            }
        }

        protected override void OnServerEventItemUpdated(long ItemID, BusinessObjectInfo boi) {
            base.OnServerEventItemUpdated(ItemID, boi);

            if (boi.ID == Constants.Security.Objects.LicenseContract.Id
                || boi.ID == Constants.Security.Objects.LicenseContractItem.Id) {
                UpdateContractIdsAndAmounts();
            }
        }

        protected override void OnServerEventItemDeleted(long ItemID, BusinessObjectInfo boi) {
            base.OnServerEventItemDeleted(ItemID, boi);

            if (boi.ID == Constants.Security.Objects.LicenseContract.Id) {
                UpdateContractIdsAndAmounts();
            }
        }

        /// <summary>
        /// Releases the cached password on disposal; any exception from disposing it is swallowed.
        /// </summary>
        protected override void OnDispose() {
            base.OnDispose();

            if (password != null) {
                try {
                    password.Dispose();
                    password = null;
                } catch (Exception) { }
            }
        }
    }
}
