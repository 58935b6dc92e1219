/*
 * Builds a localized text summary of financial statement processing. GetText walks each statement
 * result, then each of its item results, then each of their command results. Each one becomes a
 * LocalizableMessage, which Translate renders in the report's language. Messages carry inline href
 * and color tags plus placeholders that SetId and SetString fill in. A static table maps command
 * types to fixed texts, or to null, which hides that command from the report.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business.Finance.Processing.CommandHandlers;

namespace Nortavex.Business.Finance.Processing
{
	public class ProcessingNotificationReport
	{
		/// <summary>
		/// Resolved from the container in the constructor and used to get the long display text of
		/// statements and documents.
		/// </summary>
		private readonly IBusinessItemTextService businessItemTextService;
		private Portal Portal { get; }
		private int LanguageNumber { get; }
		/// <summary>
		/// Enumerated afresh on each GetText call.
		/// </summary>
		private IEnumerable<FinancialStatementProcessingResult> ProcessingResults { get; }

		public ProcessingNotificationReport(Portal portal, int languageNumber, IEnumerable<FinancialStatementProcessingResult> processingResults)
		{
			Portal = portal;
			LanguageNumber = languageNumber;
			ProcessingResults = processingResults;

			businessItemTextService = ContainerFactory.GetItem<IBusinessItemTextService>();
		}

		/// <summary>
		/// The output has one header line per statement, then one line per item indented by two
		/// spaces, shaped like '  &lt;item&gt;: &lt;color=red&gt;error&lt;/color&gt;&lt;command
		/// text&gt;;&lt;command text&gt;;'.
		/// </summary>
		public string GetText()
		{
			var sb = new StringBuilder();
			foreach (var result in ProcessingResults)
			{
				sb.Append(Translate(GetLocalizableMessage(result)));
				sb.AppendLine();
				foreach (var itemResult in result.ItemResults)
				{
					sb.Append("  ");
					sb.Append(Translate(GetLocalizableMessage(itemResult)));
					sb.Append(": ");
					// The item's own text, when present, is shown in red before the command
					// messages.
					if (!string.IsNullOrEmpty(itemResult.Text))
						sb.Append("<color=red>").Append(itemResult.Text).Append("</color>");
					// An item with no command results gets an orange not-processed note, and the
					// loop that follows then adds nothing.
					if (!itemResult.CommandResults.Any())
					{
						var localizableMessage = new LocalizableMessage("FinancialStatementItemNotProcessed", "Financial statement item is not processed");
						sb.Append("<color=orange>").Append(Translate(localizableMessage)).Append("</color>");
					}
					foreach (var commandResult in itemResult.CommandResults)
					{
						var commandMessage = GetLocalizableMessage(commandResult);
						// Null means the command is meant to stay silent, so neither text nor
						// separator is added.
						if (commandMessage != null)
						{
							sb.Append(Translate(commandMessage));
							sb.Append(";");
						}
					}
					sb.AppendLine();
				}
			}
			return sb.ToString();
		}

		private LocalizableMessage GetLocalizableMessage(FinancialStatementProcessingResult result)
		{
			var documentLink = new BusinessItemLink(result.StatementUniqueId, null);
			var documentText = businessItemTextService.GetText(result.StatementUniqueId.Id, ItemCacheFormat.Long);

			// The doubled braces give a literal {type:medium} placeholder, which SetId fills from
			// the statement's Boid. The document text is joined in directly rather than passed as
			// a placeholder.
			var message = new LocalizableMessage(null, $"[{{type:medium}}] <href={documentLink.Url}>" + documentText + "</href>");
			message.SetId("type", result.StatementUniqueId.Boid);
			return message;
		}
		private LocalizableMessage GetLocalizableMessage(FinancialStatementItemProcessingResult result)
		{
			var documentLink = new BusinessItemLink(result.StatementItemUniqueId, null);
			// A blank or whitespace-only name adds nothing; otherwise the name is wrapped in
			// parentheses, so Name becomes (Name).
			var counterpartyNameText = string.IsNullOrWhiteSpace(result.CounterpartyName) ? string.Empty : $"({result.CounterpartyName})";
			// The amount is formatted with two decimals, so 1234.5 becomes 1234.50, and the
			// currency placeholder is filled from TransactionCurrencyId.
			var message = new LocalizableMessage(null, $"[{{type:medium}}] <href={documentLink.Url}>{result.Amount:f2} [{{currency:short}}] {counterpartyNameText}</href>");
			message.SetId("type", result.StatementItemUniqueId.Boid);
			message.SetId("currency", result.TransactionCurrencyId);
			return message;
		}

		private LocalizableMessage GetLocalizableMessage(CommandHandlers.CommandResult commandResult)
		{
			// A failure takes precedence over every other rule, and the red text names the command
			// type and its message.
			if (commandResult.Status == CommandStatus.Fail)
			{
				var failedText = new LocalizableMessage(null, "<color=red>Failed [{command}]: [{message}]</color>");
				failedText.SetString("command", commandResult.Command.GetType().Name);
				failedText.SetString("message", commandResult.Message);
				return failedText;
			}

			// Relation and creation commands get a link to the affected document instead of a
			// fixed text.
			switch (commandResult.Command)
			{
				case Commands.CreateFinancialStatementItemRelationToDocumentCommand command:
					return GetLocalizableMessage(command);
				case Commands.CreateDocumentCommand command:
					return GetLocalizableMessage(command);
			}

			// A listed type with a null or empty key yields null, which hides it. Any other listed
			// type uses its key as both the id and the fallback text.
			if (CommandTransnlationKeys.TryGetValue(commandResult.Command.GetType(), out string translationKey))
			{
				if (string.IsNullOrEmpty(translationKey))
					return null;
				return new LocalizableMessage(translationKey, translationKey);
			}

			// Command types not in the table fall back to "Executed" with the type name.
			var executedMessage = new LocalizableMessage(null, "Executed [{command}]");
			executedMessage.SetString("command", commandResult.Command.GetType().Name);
			return executedMessage;
		}
		private LocalizableMessage GetLocalizableMessage(Nortavex.Business.Finance.Processing.Commands.CreateFinancialStatementItemRelationToDocumentCommand command)
		{
			// Here the url and the text go in through placeholders, whereas the statement message
			// inlines them.
			var linkUrl = new BusinessItemLink(command.DocumentId.UniqueId, null).Url;
			var docText = businessItemTextService.GetText(command.DocumentId.UniqueId.Id, ItemCacheFormat.Long);

			var message = new LocalizableMessage(null, "Relation to [{type:medium}] <href=[{url}]>[{document}]</href>");
			message.SetId("type", command.DocumentId.UniqueId.Boid);
			message.SetString("url", linkUrl);
			message.SetString("document", docText);
			return message;
		}
		private LocalizableMessage GetLocalizableMessage(Commands.CreateDocumentCommand command)
		{
			var linkUrl = new BusinessItemLink(command.Document.UniqueId, null).Url;
			var docText = businessItemTextService.GetText(command.Document.UniqueId.Id, ItemCacheFormat.Long);

			// This follows the same pattern as the relation message, taken from the created
			// document's unique id.
			var message = new LocalizableMessage(null, "Created [{type:medium}] <href=[{url}]>[{document}]</href>");
			message.SetId("type", command.Document.UniqueId.Boid);
			message.SetString("url", linkUrl);
			message.SetString("document", docText);
			return message;
		}
		
		/// <summary>
		/// All text passes through here, so the language chosen at construction applies throughout
		/// the report.
		/// </summary>
		private string Translate(LocalizableMessage message) => LocalizableMessageTranslator.Translate(message, LanguageNumber);

		/// <summary>
		/// Keys are exact runtime types, so a subclass of a listed command does not match and falls
		/// back to the Executed text.
		/// </summary>
		private static readonly Dictionary<Type, string> CommandTransnlationKeys = new Dictionary<Type, string>
		{
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorPaymentDraftStatusPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorPaymentDraftStatusNotPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetFinancialStatementItemLinkedCommand), "Status set to linked"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorPaymentOrderStatusClosedCommand), "Closed payment order"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetDebtorPaymentOrderStatusClosedCommand), "Closed payment order"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorInvoiceStatusNotPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorInvoiceStatusPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorPaymentOrderItemFailedCommand), "Payment order item failed"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetCreditorPaymentOrderItemSuccessfulCommand), "Payment order item executed"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetDebtorRefundStatusNotPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetDebtorPaymentOrderItemFailedCommand), "Payment order item failed"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetDebtorPaymentOrderItemSuccessfulCommand), "Payment order item executed"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.SetDebtorRefundStatusPaidCommand), null},
			{typeof(Nortavex.Business.Finance.Processing.Commands.ClearDebtorDocumentsCommand), "Cleared"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.ClearCreditorDocumentsCommand), "Cleared"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.ClearCreditorDocumentsWithCostReductionCommand), "Cleared with cost reduction"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.LinkFinancialStatementBatchItemCommand), "Status item set to linked"},
			{typeof(Nortavex.Business.Finance.Processing.Commands.UpdateFinancialStatementStatusCommand), "Status statement set to closed"},
		};
	}
}
