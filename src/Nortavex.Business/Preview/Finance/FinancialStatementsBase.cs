/*
 * Adds two commands for bank financial statements to a preview: importing a statement file and
 * re-running automatic matching on the statements selected in the result grid. OnCreate creates
 * both menu items, OnLayoutComplete puts the import item on the grid toolbar, and OnMenuItemClick
 * dispatches a click by item key. Each path processes statements one at a time and sends processor
 * progress to the preview's progress bar. It then posts a notification to the current user with
 * the reports. The matching item is offered in a row's context menu when that row's status is not
 * Closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business;
using Nortavex.Business.Finance.Processing;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Control = OblaTec.BW2Browser.Forms.Control;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;

namespace Nortavex.Business.Preview.Finance
{
    public abstract class FinancialStatementsBase : CustomizablePreview
    {
        /// <summary>
        /// Both menu items are created in OnCreate; the grid is looked up only after layout and
        /// stays null if that lookup fails.
        /// </summary>
        private MenuItem importStatement;
        private MenuItem runAutomaticMatching;
        private TreeGrid tgSearchResult;

        protected override void OnCreate()
        {
            base.OnCreate();

            importStatement = Menus.Add("ImportStatement", "ImportStatement", "FinGeneralledgerBankStatementImport", "");
            runAutomaticMatching = Menus.Add("RunAutomaticMatching", "RunAutomaticMatching", "GenWizard", "");
        }

        protected override void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            try
            {
                // If the host has no grid under this key, the cast yields null and the toolbar
                // access throws. The empty catch swallows that, so the preview still opens without
                // the toolbar button.
                tgSearchResult = Host["TGSearchResult"] as TreeGrid;
                ToolBar toolBar = tgSearchResult.ToolBar;
                int cell = toolBar.AddCell();
                toolBar.Add(importStatement, true, cell);
            }
            catch
            {
            }
        }

        protected override void OnMenuItemClick(string Key, MouseButtons button)
        {
            base.OnMenuItemClick(Key, button);
            // The two keys differ, so a click starts at most one of these actions.
            if (Key == importStatement.Key)
            {
                ImportStatement();
            }
            if (Key == runAutomaticMatching.Key)
            {
                RunAutomaticMatching();
            }
        }

        private void RunAutomaticMatching()
        {
            // Returning early keeps the IN list from being empty when no row is selected.
            if (!tgSearchResult.GetSelectedIDs().Any())
            {
                return;
            }
            // The selected IDs are joined into the IN list, so selecting 5 and 7 gives "IN (5,
            // 7)". Statements already Closed are filtered out here.
            string legalSearchResultSQL = $@"SELECT FinancialStatement_ID, FinancialStatement_BOID, FinancialStatement_MessageId
FROM terpFinancialStatements
WHERE FinancialStatement_ID IN ({string.Join(", ", tgSearchResult.GetSelectedIDs())})
AND FinancialStatement_Status <> {(int)FinancialStatementStatus.Closed}";

            // Each uncached row becomes a pair of the statement's unique id and its message id.
            // The pair feeds the per-statement overload below.
            var unprocessed = Portal.GetTableNoCacheUpdate(legalSearchResultSQL)
                .GetTableRows().Select(r => (
                    new ItemUniqueId(
                        id: r.AsInt64("FinancialStatement_ID"),
                        boid: r.AsInt64("FinancialStatement_BOID")),
                    r.AsString("FinancialStatement_MessageId")
                ));
            foreach ((var id, var messageId) in unprocessed)
            {
                RunAutomaticMatching(id, messageId);
            }
        }

        /// <summary>
        /// Processes one statement and posts a notification. Its subject carries the message id,
        /// and its body is the processing report in the user's language.
        /// </summary>
        private void RunAutomaticMatching(ItemUniqueId statementId, string messageId)
        {
            var processingResult = new List<FinancialStatementProcessingResult>();

            var processor = ContainerFactory.GetItem<IFinancialStatementProcessor>();
            // The handler is removed and the bar hidden in the finally block. If ProcessMessage
            // throws, the exception propagates and no notification is sent.
            processor.OnProgressChanged += OnProgressChanged;
            ProgressBarVisible = true;
            try
            {
                processingResult.Add(processor.ProcessMessage(statementId));
            }
            finally
            {
                processor.OnProgressChanged -= OnProgressChanged;
                ProgressBarVisible = false;
            }

            var report = new ProcessingNotificationReport(
                Portal,
                Portal.TryGetUserLanguageNumber(Portal.User.ID),
                processingResult
            );
            var subject = new LocalizableMessage("EbicsCamtProcessingNotificationSubject", 
                "EBICS processing notification for financial statement [{financialStatement}]");
            subject.SetString("financialStatement", messageId);
            ContainerFactory.GetItem<INotificationService>().TryCreateCurrentUserNotification(
                new NotificationParameters(statementId, subject, new LocalizableMessage(null, report.GetText())));
        }

        private void ImportStatement()
        {
            // Only a single XML or ZIP file can be picked.
            OpenFileDialog openFileDialog1 = new OpenFileDialog
            {
                AddExtension = true,
                CheckFileExists = true,
                CheckPathExists = true,
                DereferenceLinks = true,
                DefaultExt = "xml",
                Filter = "XML files (*.xml)|*.xml| ZIP files (*.zip)|*.zip",
                Multiselect = false,
                Title = GetCaptionByKey("ImportStatement")
            };
            // A cancelled dialog skips both the import and the grid refresh.
            if (openFileDialog1.ShowDialog() != System.Windows.Forms.DialogResult.OK)
            {
                return;
            }
            ImportFile(openFileDialog1.FileName);
            // The refresh makes newly imported statements appear in the grid.
            tgSearchResult.RefreshData();
        }

        private void ImportFile(string fileName)
        {
            var finStatementImport = new FinancialStatementImporter(Portal);
            // The results are materialized once, so the same list feeds both the processing loop
            // and the import report.
            var importResults = finStatementImport.ImportFile(fileName).ToList();
            var processingResult = new List<FinancialStatementProcessingResult>();
            foreach (var importResult in importResults)
            {
                // A result with an empty statement id is not processed, but it still appears in
                // the import report.
                if (!importResult.StatementUniqueId.IsEmpty)
                {
                    var processor = new FinancialStatementProcessor(Portal);
                    processor.OnProgressChanged += OnProgressChanged;
                    ProgressBarVisible = true;
                    try
                    {
                        processingResult.Add(processor.ProcessMessage(importResult.StatementUniqueId));
                    }
                    finally
                    {
                        processor.OnProgressChanged -= OnProgressChanged;
                        ProgressBarVisible = false;
                    }
                }
            }
            // Both reports are joined into one text, separated by a newline. The notification uses
            // an empty id because it covers a whole file rather than one statement.
            var importReport = new ImportNotificationReport(Portal, Portal.User.CurrentLanguageNumber, fileName, importResults);
            var processingReport = new ProcessingNotificationReport(Portal, Portal.User.CurrentLanguageNumber, processingResult);
            ContainerFactory.GetItem<INotificationService>().TryCreateCurrentUserNotification(
                new NotificationParameters(ItemUniqueId.Empty, "Processed statements", importReport.GetText() + Environment.NewLine + processingReport.GetText()));
        }

        private void OnProgressChanged(object sender, ProgressEventArgs e)
        {
            if (ProgressBarVisible)
            {
                // Percent is scaled by 100, so 0.25 shows as 25. Events that arrive while the bar
                // is hidden are ignored.
                ProgressBarPercent = 100.0 * e.Percent;
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // The index check rejects -1 and indexes beyond the table before the status is read.
            if (e is TreeGrid.OnShowPopupMenu eOnShowPopupMenu && tgSearchResult != null &&
                eOnShowPopupMenu.RowIndex > -1 &&
                eOnShowPopupMenu.RowIndex < tgSearchResult.InnerTable.RowCount)
            {
                var statementStatus = tgSearchResult.InnerTable.GetValueAsInt32(eOnShowPopupMenu.RowIndex, "FinancialStatement_Status");
                // The matching item is inserted at position 0, the top of the context menu.
                if (statementStatus != (int)FinancialStatementStatus.Closed) 
                    eOnShowPopupMenu.MenuBar.AddAtPosition(runAutomaticMatching, 0);
            }
        }
    }
}
