/*
 * Holds a maintenance object's business logic: menu setup and auto-numbering on creation,
 * read-only rules for the commissioning date and investment dates, and input and account-security
 * checks before saving. Changing either amount re-runs the date read-only rule. OnLayout hooks the
 * cases grid and loads the avatar picture, and refreshing the documents grid loads it again. Two
 * shared actions open a validation wizard and start a depreciation background run for the selected
 * object IDs. After a create or update that changed a valuation input, the investment amount is
 * written into the server event data.
 */
using System;
using System.Data;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using Nortavex.Business;
using System.Windows.Forms;
using System.Diagnostics;
using Nortavex.Business.Finance.FixedAssets;
using Nortavex.Workflows;
using System.Linq;
using Constants = Nortavex.Business.Constants;
using Control=OblaTec.BW2Browser.Forms.Control;
using System.Threading.Tasks;
using System.Threading;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    public class MaintenanceObject : BusinessSuiteBase
    {
        private const int AvatarWidth = 160;
        private const int AvatarHeight = 200;
        private static readonly TraceSource trace = new TraceSource("Business.CustomerService");

        private const string AssignDocumentLinkRoleActionKey = "AssignDocumentLinkRole";
        private const string AssignDocumentLinkRoleCaptionKey = "AssignDocumentLinkRole";

        /// <summary>
        /// Input properties whose change puts the investment amount into the server event data in
        /// OnPostServerEvent.
        /// </summary>
        private static readonly string[] UpdateValuationOnChangePropertyNames = new string[]
        {
            "MaintenanceObject_Input_InvestmentAmountCC",
            "MaintenanceObject_Input_InvestmentDate",
            "MaintenanceObject_Input_RemainingValueAmountCC",
            "MaintenanceObject_Input_RemainingValueDate",
        };

        /// <summary>
        /// Account properties whose change, like a company change, triggers the company security
        /// check before save; their values are also the account IDs that check queries.
        /// </summary>
        private static readonly string[] FinancialAccountPropertyNames = new string[]
        {
            "MaintenanceObject_ValueAdjustment_FinancialAccount_ID",
            "MaintenanceObject_DepreciationExpense_FinancialAccount_ID",
            "MaintenanceObject_BalanceValue_FinancialAccount_ID",
        };

        /// <summary>
        /// Created on first use in GetIsCommissioningDateReadOnly and then reused, so the
        /// occurrence query runs at most once per item however often SetReadOnly is called.
        /// </summary>
        private Lazy<bool> isCommissioningDateReadOnlyLazy;

        [CallableAction(CallableActionMode.SharedAction)]
        public static void OpenServiceOccurrenceValidationWizard(ActionCallerInfo aci)
        {
            // The wizard receives every related item ID, so one dialog covers all selected
            // maintenance objects.
            var wizard = (ServiceOccurrenceValidationWizard)aci.GetCallingBusinessItem().Portal
                .CreateItem(Constants.CustomerServices.Objects.ServiceOccurrenceValidationWizard.Guid);
            wizard.AddMaintenanceObjectIds(aci.RelatedItemIDRange);
            wizard.ShowDialog();
        }

        [CallableAction(CallableActionMode.SharedAction)]
        public static void CreateDepreciationTransactions(ActionCallerInfo aci)
        {
            MessageBoxButton messageBoxResult = MessageBoxButton.OK;
            // The user picks an opening document whose accounting period is not closed; any result
            // other than OK, such as cancelling, ends the action before anything runs.
            long openingDocumentId = aci.GetCallingBusinessItem()
                .Browse(Constants.Finance.Objects.OpeningDocument.Guid, 0, $"FinancialDocument_AccountingPeriod_Status_Dimension_ID <> {Constants.Finance.Dimensions.AccountingPeriodStatusClosed.Id}", "", ref messageBoxResult);
            if (messageBoxResult != MessageBoxButton.OK)
            {
                return;
            }

            // Single() throws unless exactly one row matches, so the chosen document must exist
            // and supply its date range.
            var openingDocumentPeriod = aci.GetCallingBusinessItem().Portal.GetTable(
                $@"SELECT FinancialDocument_Date, FinancialDocument_DateEnd
FROM terpFinancialDocuments
WHERE FinancialDocument_ID = {openingDocumentId}")
                .GetTableRows()
                .Select(r => new DateTimeInterval(r.AsDateTime("FinancialDocument_Date"), r.AsDateTime("FinancialDocument_DateEnd")))
                .Single();

            // Depreciation runs as a cancellable background process over the chosen document's
            // period and the selected IDs; the window stays open on completion or failure, and
            // progress goes through the process callback.
            aci.GetCallingBusinessItem().ExecuteAsBackgroundProcess<IInteractive>(
                new BackgroundProcessSettings
                {
                    Title = nameof(CreateDepreciationTransactions),
                    KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed,
                    IsAutoDispose = true,
                    IsAllowCancel = true
                },
                (backgroundProcess, interactive) => ContainerFactory.GetItem<IDepreciationService>()
                .CreateTransactions(openingDocumentPeriod, aci.RelatedItemIDRange, backgroundProcess.CancellationToken, backgroundProcess.OnProgressChanged));
        }

        #region Properties
        private long CompanyId => Properties["MaintenanceObject_Company_ID"].ValueAsInt64;

        private decimal InputInvestmentAmount => Properties["MaintenanceObject_Input_InvestmentAmountCC"].ValueAsDecimal;
        private DateTime? InputInvestmentDate => Properties["MaintenanceObject_Input_InvestmentDate"].ValueAsNullableDateTime;

        private decimal InputRemainingValueAmount => Properties["MaintenanceObject_Input_RemainingValueAmountCC"].ValueAsDecimal;
        private DateTime? InputRemainingValueDate => Properties["MaintenanceObject_Input_RemainingValueDate"].ValueAsNullableDateTime;

        #endregion

        protected override void OnCreate()
        {
            base.OnCreate();
            Menus.Add(AssignDocumentLinkRoleActionKey, AssignDocumentLinkRoleCaptionKey, "actioninfo", "");
            SetAutoNumber();
        }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();
            // Only an editable item needs these rules, because the base call has already locked a
            // read-only one.
            if (!ReadOnly)
            {
                // The commissioning date is locked once any service occurrence exists for this
                // object.
                Properties["MaintenanceObject_CommissioningDate"].ReadOnly = GetIsCommissioningDateReadOnly();

                SetInvestmentDatesReadOnly();
            }
        }

        private void SetInvestmentDatesReadOnly()
        {
            // Each date is locked and reset while its amount is zero; for example, setting the
            // investment amount to 0 locks and resets the investment date.
            Properties["MaintenanceObject_Input_InvestmentDate"].SetReadOnlyAndResetValue(InputInvestmentAmount == decimal.Zero);
            Properties["MaintenanceObject_Input_RemainingValueDate"].SetReadOnlyAndResetValue(InputRemainingValueAmount == decimal.Zero);
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            switch (sender.Name)
            {
                case "MaintenanceObject_Input_InvestmentAmountCC":
                case "MaintenanceObject_Input_RemainingValueAmountCC":
                    SetInvestmentDatesReadOnly();
                    break;
            }
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            // A non-zero amount needs its date. The exception carries the property and its control
            // so the missing field can be pointed out. The remaining value follows the same rule
            // below.
            if (InputInvestmentAmount != decimal.Zero)
            {
                if (!InputInvestmentDate.HasValue)
                {
                    var p = Properties["MaintenanceObject_Input_InvestmentDate"];
                    throw new BW2DataMissingException(p, p.FindControl());
                }
            }


            if (InputRemainingValueAmount != decimal.Zero)
            {
                if (!InputRemainingValueDate.HasValue)
                {
                    var p = Properties["MaintenanceObject_Input_RemainingValueDate"];
                    throw new BW2DataMissingException(p, p.FindControl());
                }
            }

            // The security query runs only when the company or one of the accounts changed, so
            // other saves skip it.
            if (Properties["MaintenanceObject_Company_ID"].HasChanged || FinancialAccountPropertyNames.Any(x => Properties[x].HasChanged))
            {
                AssertFinancialAccountCompanySecurity();
            }
        }

        private void AssertFinancialAccountCompanySecurity()
        {
            // With no company set, or at most one cached company, there is nothing to check.
            if (CompanyId == 0)
            {
                return;
            }
            if (Portal.Cache.GetCachedIDs(Constants.Organization.Objects.Company.Id).Count() <= 1)
            {
                return;
            }

            // Finds those of the three accounts that have item security active but no security
            // setting linking them to this item's company.
            var sql = $@"SELECT FinancialAccount_ID
FROM terpFinancialAccounts
WHERE FinancialAccount_ID IN ({string.Join(",", FinancialAccountPropertyNames.Select(x => Properties[x].ValueAsInt64))})
AND FinancialAccount_ItemSecurityActive = 1 AND NOT EXISTS (
  SELECT 1 FROM terpItemsSecuritySettings
  WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = {CompanyId}
)";
            var wrongFinancialAccountSecurity = Portal.GetTableNoCacheUpdate(sql).GetTableRows().Select(x => x.AsInt64("FinancialAccount_ID")).ToList();
            if (wrongFinancialAccountSecurity.Count > 0)
            {
                // Logs the short texts of the offending accounts, then cancels the save with a
                // translation key.
                trace.Error1("Financial account(s) " + string.Join(", ", wrongFinancialAccountSecurity.Select(x => Portal.Cache.GetItemTextShort(x))) + " have wrong company security");
                throw new BW2CancelledException("SalesPurchaseDocumentFinancialAccountSecurity");
            }
        }


        protected override void OnPostServerEvent(BusinessItem.PostServerEventStructure se, ref bool cancel)
        {
            base.OnPostServerEvent(se, ref cancel);
            // Applies only to creates and updates that changed a valuation input. The amount is
            // formatted with the invariant culture, so 1234.5 is sent as "1234.5" whatever the
            // user's locale.
            if (UpdateValuationOnChangePropertyNames.Any(x => Properties[x].HasChanged))
            {
                if (se.EventType == ServerEventEnum.CreateEvent || se.EventType == ServerEventEnum.UpdateEvent)
                {
                    se.DataDictionary[Constants.CustomerServices.PropertyNames.MaintenanceObject.Input.InvestmentAmountCC] = InputInvestmentAmount.ToString(System.Globalization.CultureInfo.InvariantCulture);
                }
            }
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            TreeGrid tgCases = (TreeGrid)Host["TGCases"];
            // New items created from the cases grid are prefilled in OnNewCases.
            tgCases.OnNewItem += OnNewCases;

            SetAvatar();
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (sender.Name == "TGDocuments")
            {
                if (e is TreeGrid.OnShowPopupMenu)
                {
                    var tg = (TreeGrid)sender;
                    var ce = (TreeGrid.OnShowPopupMenu)e;
                    // The entry is added only when the popup opens on an actual row; a RowIndex of
                    // -1 or beyond the table adds nothing.
                    if (ce.RowIndex > -1 && ce.RowIndex < tg.InnerTable.RowCount)
                    {
                        ce.MenuBar.AddAtPosition(Menus[AssignDocumentLinkRoleActionKey], 1);
                    }
                }
                else if (e is TreeGrid.RefreshingData)
                {
                    // The avatar is loaded by a document link role, so a refresh of the documents
                    // grid reloads it.
                    SetAvatar();
                }
            }
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            if (Key == AssignDocumentLinkRoleActionKey)
            {
                TreeGrid tgDocuments = (TreeGrid)Host[Constants.DocumentManagement.Grids.Documents.Name];
                SetDocumentLinkRole(tgDocuments);
            }
        }

        private void OnNewCases(TreeGrid sender, BusinessItem item)
        {
            // Only support requests get the account, the contact and this object's ID copied in.
            if (item.BusinessObject.ID == Constants.CustomerServices.Objects.SupportRequest.Id)
            {
                item.Properties["Case_Account_ID"].Value = Properties["MaintenanceObject_Account_ID"].Value;
                item.Properties["Case_AccountContact_ID"].Value = Properties["MaintenanceObject_AccountContact_ID"].Value;
                item.Properties["Case_MaintenanceObject_ID"].Value = ID;
            }
        }

        /// <summary>
        /// Loads the 160 by 200 avatar on a thread-pool task so the form does not block. The
        /// picture is assigned only if the item is still open and hosted, because the form can
        /// close while loading.
        /// </summary>
        private async void SetAvatar()
        {
            await ExecuteAsInteractiveAsync(async _ =>
            {
                var avaCtrl = (Picture)Host["Avatar"];
                if (avaCtrl != null)
                {
                    ExecuteAsInteractiveAsync(async interactive =>
                    {
                        var avatar = await Task.Run(() => ObjectPictureLoader.LoadAvatar(ID, Constants.DocumentManagement.Dimensions.DocumentLinkRoleMaintenanceObjectAvatar.Id, AvatarWidth, AvatarHeight));
                        if (!IsClosed && Host != null)
                        {
                            avaCtrl.Picture = avatar;
                        }
                    });
                }
            });
        }

        private bool GetIsCommissioningDateReadOnly()
        {
            if (isCommissioningDateReadOnlyLazy == null)
            {
                isCommissioningDateReadOnlyLazy = new Lazy<bool>(() =>
                {
                    // An unsaved item (ID 0) cannot have occurrences, so it stays editable without
                    // a query.
                    if (ID == 0)
                    {
                        return false;
                    }
                    var sql = $@"
SELECT TOP 1 CAST(1 AS BIT)
FROM [dbo].[terpMaintenanceServiceOccurrences]
JOIN [dbo].[terpMaintenanceObjectsServices] ON 
	[MaintenanceObjectService_ID] = [MaintenanceServiceOccurrence_MaintenanceObjectService_ID] AND 
	[MaintenanceObjectService_MaintenanceObject_ID] = {ID}";
                    // Any returned row means at least one occurrence exists for a service of this
                    // object, which makes the date read-only.
                    return Convert.ToBoolean(Portal.GetSQLValue(sql));
                });
            }
            return isCommissioningDateReadOnlyLazy.Value;
        }

        private void SetAutoNumber()
        {
            // Only new items receive a number.
            if (ID != 0) return;

            // The number property is bound to the counter row for maintenance object numbers in
            // tbw2Numbers instead of a fixed value, and managed updates of it are allowed.
            var autoNumber = new ResolveAutoNumber(
                        "tbw2Numbers",
                        "Number_Next",
                        "Number_Filter='MaintenanceObject_Number'");
            Properties["MaintenanceObject_Number"].ManagedValue = autoNumber;
            Properties["MaintenanceObject_Number"].AllowManagedUpdate = true;

        }
    }
}
