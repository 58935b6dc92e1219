/*
 * Builds a translated multi-line summary of import results: an optional file header line, then one
 * line per result. Each result's status picks a message template, and its placeholders are filled
 * from that result's fields. The template is then translated into the configured language number.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public class ImportNotificationReport
    {
        private Portal Portal { get; }
        private int LanguageNumber { get; }
        private string Filename { get; }
        private IEnumerable<FinancialStatementImportResult> ImportResults { get; }

        public ImportNotificationReport(Portal portal, int languageNumber, string filename, IEnumerable<FinancialStatementImportResult> importResults)
        {
            Portal = portal;
            LanguageNumber = languageNumber;
            Filename = filename;
            ImportResults = importResults;
        }

        public string GetText()
        {
            var builder = new StringBuilder();
            // The header line is left out when the filename is null or empty. An empty result list
            // with no filename yields an empty string.
            if (!string.IsNullOrEmpty(Filename))
                builder.Append(Translate(new LocalizableMessage("File"))).Append(" ").Append(Filename).AppendLine();

            foreach (var importResult in ImportResults)
            {
                builder.Append(Translate(GetLocalizableMessage(importResult)));
                builder.AppendLine();
            }

            return builder.ToString();
        }

        /// <summary>
        /// The switch only picks the template and any fields specific to one status. The fields
        /// shared by all statuses are filled after it.
        /// </summary>
        private LocalizableMessage GetLocalizableMessage(FinancialStatementImportResult result)
        {
            LocalizableMessage message;
            switch (result.Status)
            {
                case FinancialStatementImportStatus.Success:
                    message = new LocalizableMessage(null, "Message [{messageId}] imported. Created [{type:medium}] <href=[{linkUrl}]>[{messageId}]</href>");
                    // The type placeholder is filled from the statement id's Boid, and the link
                    // URL points to the created statement.
                    message.SetId("type", result.StatementUniqueId.Boid);
                    message.SetString("linkUrl", new BusinessItemLink(result.StatementUniqueId, null).Url);
                    break;

                case FinancialStatementImportStatus.Fail:
                    message = new LocalizableMessage(null, "Message [{messageId}] import failed: <color=red>[{text}]</color>");
                    break;

                case FinancialStatementImportStatus.Skip:
                    message = new LocalizableMessage(null, "Message [{messageId}] skipped: <color=orange>[{text}]</color>");
                    break;

                // Any status not listed here throws, so a new status value aborts the whole report
                // until a case is added for it.
                default:
                    throw new NotImplementedException($"Unknown status: {result.Status}");
            }

            message.SetString("messageId", result.MessageId);
            // For successes the text is still set, but the Success factory leaves it unset, and
            // the success template does not use it.
            message.SetString("text", result.Text);
            return message;
        }

        private string Translate(LocalizableMessage message)
        {
            return LocalizableMessageTranslator.Translate(message, LanguageNumber);
        }
    }
}
