/*
 * Shows debtor, creditor and expense documents in three grids and sends them to the general ledger
 * on demand. Pressing the Transfer toolbar action first checks posting period permission for the
 * company and the date range held in the Runtime_ properties. If permission is granted, Transfer
 * collects document ids from the grids according to the two transfer flags and runs the ledger
 * transfer service as a background process. That process reports progress while running and a
 * final count through ShowProgress.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using System;
using System.Linq;
using System.Windows.Forms;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business;
using Nortavex.Business.Finance.PostingPeriod;
using Nortavex.Business.Finance.Transfer;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class NotTransferredFinancialDocuments : BusinessSuiteBase
    {
        /// <summary>
        /// Grids looked up by name in OnLayout; Transfer reads their current rows, so they must be
        /// laid out and filled before the action is used.
        /// </summary>
        private TreeGrid tgDeptorDocument;
        private TreeGrid tgCreditorDocument;
        private TreeGrid tgExpenseDocument;

        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add("Runtime_CompanyID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_StartDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_EndDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, PropertyInfo.ContentType.ctNormal, 0);
            // The two flags choose which grids Transfer reads, and they are also passed into the
            // transfer parameters.
            Properties.Add("Runtime_TransferDebtors", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);
            Properties.Add("Runtime_TransferCreditors", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, true, PropertyInfo.ContentType.ctNormal, 0);

            Menus.Add("Transfer", "Transfer", "filetransfer", "");
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            tgDeptorDocument = (TreeGrid)Host["TGNotTransferredDebtors"];
            tgCreditorDocument = (TreeGrid)Host["TGNotTransferredCreditors"];
            tgExpenseDocument = (TreeGrid)Host["TGNotTransferredExpenses"];
        }

        protected override void OnFillToolBar()
        {
            base.OnFillToolBar();
            Host.ToolBar.Add(Menus["Transfer"]);
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);

            if (Key == "Transfer")
            {
                var startDate = Properties["Runtime_StartDate"].ValueAsDateTime;
                var endDate = Properties["Runtime_EndDate"].ValueAsDateTime;
                var companyId = Properties["Runtime_CompanyID"].ValueAsInt64;
                // The start date is used only for this permission check; Transfer itself receives
                // just the end date and the flags.
                bool difference = ContainerFactory.GetItem<IPostingPeriodPermissionService>().HasPermission(
                        PostingPeriodPermissions.GeneralLedger,
                        startDate,
                        endDate,
                        companyId,
                        0);
                // Without permission an information message is shown and nothing is transferred.
                if (!difference)
                {
                    ShowInformation<IInteractive>("NoBookingCauseOfLimitation", "Prime", false, null);
                    return;
                }
                else
                {
                    Transfer(endDate, Properties["Runtime_TransferDebtors"].ValueAsBoolean, Properties["Runtime_TransferCreditors"].ValueAsBoolean);
                }
            }
        }

        private void Transfer(DateTime endDate, bool transferDebtors, bool transferCreditors)
        {
            var financialsTransferService = ContainerFactory.GetItem<IGeneralLedgerTransferService>();
            // The parameters carry the end date and both flags; the document ids are added to them
            // below.
            var transferParameters = new GeneralLedgerTransferParameters(endDate, transferDebtors, transferCreditors);

            // The branches are independent: debtor documents and creditor and expense
            // documents are each added when their option is selected.
            if (transferDebtors)
            {
                transferParameters.AddDocuments(tgDeptorDocument.InnerTable.GetTableRows().Select(c => new ItemUniqueId(c.AsInt64("SalesDocument_ID"), c.AsInt64("SalesDocument_BOID"))).ToList());
            }
            if (transferCreditors)
            {
                transferParameters.AddDocuments(tgCreditorDocument.InnerTable.GetTableRows().Select(c => new ItemUniqueId(c.AsInt64("PurchaseDocument_ID"), c.AsInt64("PurchaseDocument_BOID"))).ToList());
                // Expense rows are read with the same PurchaseDocument_ columns as creditor rows
                // and are sent only when creditors are selected.
                transferParameters.AddDocuments(tgExpenseDocument.InnerTable.GetTableRows().Select(c => new ItemUniqueId(c.AsInt64("PurchaseDocument_ID"), c.AsInt64("PurchaseDocument_BOID"))).ToList());
            }

            // The process can be cancelled after a confirmation, and its cancellation token is
            // handed to the service so the transfer can stop early.
            BackgroundProcessSettings bgpSettings = new BackgroundProcessSettings
            {
                Title = GetCaptionByKey("FinancialTransferDocument"),
                IsAllowCancel = true,
                IsAskOnCancel = true,
                KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed | BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed
            };

            this.ExecuteAsBackgroundProcess(bgpSettings, (backgroundProcess) =>
            {
                Action<ProgressEventArgs> reportProgressCallback = (args) =>
                {
                    // Percent is scaled by 100, so a value of 0.25 shows as 25 percent.
                    backgroundProcess.SetProgressPercent(args.Percent * 100.0);
                    backgroundProcess.SetProgressText(args.Message);
                };
                // Runs inside the background process; once the service returns, the final counts
                // replace the last progress report.
                GeneralLedgerTransferResults result = financialsTransferService.Transfer(transferParameters, reportProgressCallback, backgroundProcess.CancellationToken);
                ShowProgress(backgroundProcess, result.TotalCount, result.TransferredCount, result.FailedCount);
            });
        }

        private void ShowProgress(IBackgroundProcess backgroundProcess, int total, int transferred, int failed)
        {
            // Shows transferred against total, for example 30 / 40.
            backgroundProcess.SetInfoLine1(string.Format("{0} / {1}", transferred, total));
            if (failed > 0)
            {
                // The second line with the failed count appears only when at least one document
                // failed.
                backgroundProcess.SetInfoLine2(string.Format("{0}: {1}", GetCaptionByKey("Failed"), failed));
            }
            // Failed documents count as done: with 40 total, 30 transferred and 2 failed the bar
            // shows 80. A total of 0 shows 100 and avoids dividing by zero.
            backgroundProcess.SetProgressPercent(total > 0 ? (((double)(transferred + failed) / total) * 100) : 100);
            backgroundProcess.SetProgressText(string.Format("Transferred {0} / {1}. Failed: {2}", transferred, total, failed));
        }

    }
}
