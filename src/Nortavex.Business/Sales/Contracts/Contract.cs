/*
 * Runs three shared actions on sales contracts and converts a single contract into a versioned
 * one. Collective invoicing hands the selected IDs to a wizard. Currency change asks for a new
 * currency and, if needed, a rate, then passes the whole selection to a worker while driving the
 * caller's progress bar. Conversion opens each contract, builds a new versioned-contract item from
 * it and turns the contract itself into a contract version. All of this goes into one database
 * script and one transaction, after which the old item's cache entry is dropped.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Sales.Documents;
using Microsoft.VisualBasic;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Sales.Contracts
{
    public class Contract : ContractBase, IContractToInvoiceSourceDocument
    {
        public void SetNextInvoicingPeriod(DBScript dbs)
        {
            SetNextInvoicingPeriod();
        }

        /// <summary>
        ///     Generates collective invoices for several contracts.
        /// </summary>
        /// <param name="aci">the action caller info.</param>
        [CallableAction(CallableActionMode.SharedAction)]
        public static void GenerateCollectiveInvoices(ActionCallerInfo aci)
        {
            // The wizard works on the calling item and gets the selected IDs, a grouping object
            // and a generator bound to the caller's portal.
            var gw = new ContractInvoiceGenerationWizard(aci.GetCallingBusinessItem());
            gw.GenerateWithProgressItem(aci.RelatedItemIDRange, new ContractCollectiveInvoiceGrouping(),
                new ContractCollectiveInvoiceGenerator(aci.GetCallingBusinessItem().Portal));
        }

        [CallableAction(CallableActionMode.SharedAction)]
        public static void ChangeCurrency(ActionCallerInfo aci)
        {
            // An empty selection ends the action here, which also keeps First() below from failing
            // on an empty range.
            if (aci.RelatedItemIDRange.Length == 0)
            {
                return;
            }

            var callerItem = aci.GetCallingBusinessItem();
            // Company and current currency come from the first selected document only, yet the
            // chosen currency and rate are applied to the whole selection.
            var data = callerItem.Portal.GetTable(
                $"SELECT SalesDocument_Company_ID, SalesDocument_Currency_ID\r\nFROM terpSalesDocuments\r\nWHERE SalesDocument_ID = {aci.RelatedItemIDRange.First()}");

            var oldCompany = data.GetValueAsInt64(0, "SalesDocument_Company_ID");
            var oldCurrency = data.GetValueAsInt64(0, "SalesDocument_Currency_ID");

            var mbb = MessageBoxButton.OK;

            var newCurrency = callerItem.Browse(Constants.Finance.Objects.Currency.Guid, oldCurrency, "", "", ref mbb);

            // A result of 0 from the browse dialog counts as no choice and ends the action.
            if (newCurrency == 0)
            {
                return;
            }

            // The confirmation is asked only when the currency really changes; picking the same
            // currency skips it and still goes on to the rate and the conversion.
            if ((newCurrency != oldCurrency)
                && (callerItem.Ask<IInteractive>(YesNoResult.Yes, "ChangeCurrencyCausesPriceFinding") ==
                    YesNoResult.No))
            {
                return;
            }

            var currencyCalculator = CurrencyCalculatorFactory.Instance;

            var companyCurrencyId = currencyCalculator.GetCompanyCurrency(oldCompany).Id;

            // The rate is taken between the chosen currency and the company's own currency, looked
            // up for the first document's company.
            var crossRate = currencyCalculator.GetCrossRate(newCurrency, companyCurrencyId, oldCompany);

            // For the company currency the computed rate is used without asking; otherwise the
            // user may edit it, shown with four to nine decimals, so 1.08 appears as 1.0800.
            if (newCurrency != companyCurrencyId)
            {
                var title = callerItem.Portal.Cache.GetItemTextMedium(newCurrency);
                var inputValue = callerItem.InputBox("SalesDocument_CurrencyRate", title, "currency",
                    crossRate.ToString("0.0000#####"));
                // A null answer means the input box was cancelled.
                if (inputValue == null)
                {
                    return;
                }
                // The typed value is parsed with the current culture; text that does not parse
                // shows a message and aborts without changing anything.
                if (!decimal.TryParse(inputValue, out crossRate))
                {
                    callerItem.ShowInformation("ValueIsNotNumeric");
                    return;
                }
            }

            var cancellationTokenSource = new System.Threading.CancellationTokenSource();
            // Percent is scaled by 100, so 0.25 shows as 25, and DoEvents lets the UI repaint
            // while the worker runs on this thread.
            Action<ProgressEventArgs> progressAction = (e) =>
            {
                callerItem.ProgressBarPercent = e.Percent * 100;
                callerItem.Application.DoEvents();
            };

            var worker = new ContractCurrencyChange();

            // Failures are logged and shown instead of rethrown, and the finally block hides the
            // progress bar either way.
            try
            {
                callerItem.ProgressBarVisible = true;
                worker.ChangeCurrency(aci.RelatedItemIDRange, newCurrency, crossRate, cancellationTokenSource.Token,
                    progressAction);
            }
            catch (Exception ex)
            {
                callerItem.Portal.Trace.Log(ex, callerItem);
                callerItem.ShowInformation(ex.Message);
            }
            finally
            {
                callerItem.ProgressBarVisible = false;
            }
        }

        [CallableAction(CallableActionMode.SharedAction)]
        public static void ConvertToVersionedContracts(ActionCallerInfo aci)
        {
            // When called from an open contract, only that contract is converted and the selected
            // range is ignored.
            if (aci.GetCallingBusinessItem() is Contract contract)
            {
                contract.ConvertToVersionedContract();
                return;
            }
            foreach (var id in aci.RelatedItemIDRange)
            {
                // Each selected ID is opened and cast to Contract, then closed in finally even
                // when conversion throws.
                contract = (Contract) aci.GetCallingBusinessItem().Portal.OpenItem(id, Constants.Sales.Objects.Contract.Id);
                try
                {
                    contract.ConvertToVersionedContract();
                }
                finally
                {
                    CloseItemIfOpen(contract);
                }
            }
        }

        private void ConvertToVersionedContract()
        {
            // The start date is worked out before the script is built, because it reads this
            // contract's properties and existing invoices.
            var firstPeriodStart = CalculateFirstVersionStartDate();

            var portal = Portal;
            // The old identity is kept so its cache entry can be removed after the script has run.
            var oldContractId = UniqueId;

            using (var dbs = portal.CreateDBScript())
            {
                // All statements below, the new versioned contract, the conversion and the update,
                // are committed together when Execute runs.
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                var biVersionedContract = portal.CreateItem(Constants.Sales.Objects.VersionedContract.Guid, false);
                biVersionedContract.CopyFrom(this);
                // Managed document properties are copied in a separate step after CopyFrom.
                CopyDocumentManagementProperties(biVersionedContract);
                biVersionedContract.SaveAndCloseToDBScript(dbs, false);

                // This document itself becomes a contract version inside the same script.
                ConvertTo(dbs.Portal.ConfigurationInfo.BusinessObjectInfos[Constants.Sales.Objects.ContractVersion.Id], dbs);

                // The converted row is linked to the new versioned contract through its Guid, gets
                // the computed start date or NULL when none was found, and loses its end date.
                dbs.AddSQL(
                    $@"UPDATE terpSalesDocuments SET 
SalesDocument_Abo_SalesDocument_ID = {ResolveID.FromGuid(dbs, biVersionedContract.UniqueId.Guid)},
SalesDocument_DateStart = {(firstPeriodStart == DateTime.MinValue ? "NULL" : BusinessProperty.GetTimeStamp(firstPeriodStart.Date, DateFormat.GeneralDate))},
SalesDocument_DateEnd = NULL
WHERE SalesDocument_ID = {UniqueId.Id}");

                dbs.Execute();
            }

            // Dropped only after Execute, so later reads of this ID see the converted item.
            portal.RemoveItemInfoCache(oldContractId.Id, oldContractId.Guid);
        }

        /// <summary>
        /// Order of choice: the contract's own start date; else the earliest next-period start of
        /// its non-deleted invoices; else its own next-period start. A MinValue result from the
        /// query counts as no invoice found.
        /// </summary>
        private DateTime CalculateFirstVersionStartDate()
        {
            if (!PropertyStartDate.IsEmpty)
            {
                return PropertyStartDate.ValueAsDateTime;
            }

            var sql = $@"SELECT MIN({PropertyNextPeriodStartDate.Name})
FROM terpSalesDocuments
WHERE SalesDocument_Abo_SalesDocument_ID = {ID}
AND SalesDocument_BOID =  {Constants.Sales.Objects.Invoice.Id}
AND SalesDocument_Edit_Status_Dimension_ID <> {Constants.Sales.Dimensions.EditStatusDeleted.Id}";

            var value = Convert.ToDateTime(Portal.GetSQLValue(sql));
            if (value != DateTime.MinValue)
            {
                return value;
            }

            return PropertyNextPeriodStartDate.ValueAsDateTime;
        }

        private void CopyDocumentManagementProperties(BusinessItem biVersionedContract)
        {
            foreach (var biProperty in Properties.GetProperties())
            {
                // Only managed, non-system properties are copied, and names starting with Item_
                // are skipped in any letter case; the target is expected to have a property of the
                // same name.
                if (biProperty.IsManaged && !biProperty.IsSystem && !biProperty.Name.StartsWith("Item_", StringComparison.InvariantCultureIgnoreCase))
                {
                    biVersionedContract.Properties[biProperty.Name].ManagedValue = biProperty.ManagedValue;
                }
            }
        }
    }
}
