/*
 * Turns the result of processing a payment status report into localized text, one line per
 * message. GetText writes, in order, a link line for the payment order, the lines for the
 * processing and report status, one line for each command result that is not suppressed, and the
 * builder's own messages. Each message goes through Translate in the language passed to GetText.
 * That language is kept in a field set at the start of GetText, so Translate relies on GetText
 * having set it for the current call.
 */
using System;
using System.Collections.Generic;
using System.Text;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.StatusReport
{
    public class StatusReportProcessingReport : PaymentOrders.IStatusReportProcessingReport
    {
        private readonly IBusinessItemTextService businessItemTextService;
        private int LanguageNumber;

        /// <summary>
        /// Maps command types to a translation key, used both as the key and as the default text. A
        /// null value hides that command's success line, and a type that is not listed gets a
        /// generic "Executed" line instead.
        /// </summary>
        private static readonly Dictionary<Type, string> CommandTransnlationKeys = new Dictionary<Type, string>
        {
            { typeof(Processing.Commands.SetCreditorPaymentDraftStatusNotPaidCommand), null },
            { typeof(Processing.Commands.SetCreditorPaymentOrderStatusClosedCommand), "Closed payment order" },
            { typeof(Processing.Commands.SetDebtorPaymentOrderStatusClosedCommand), "Closed payment order" },
            { typeof(Processing.Commands.SetCreditorInvoiceStatusNotPaidCommand), null },
            { typeof(Processing.Commands.SetCreditorPaymentOrderItemFailedCommand), "Payment order item failed" },
            { typeof(Processing.Commands.SetDebtorRefundStatusNotPaidCommand), null },
            { typeof(Processing.Commands.SetDebtorPaymentOrderItemFailedCommand), "Payment order item failed" }
        };

        public StatusReportProcessingReport()
        {
            // The text service is resolved from the container once per instance and renders the
            // payment order's medium text.
            businessItemTextService = ContainerFactory.GetItem<IBusinessItemTextService>();
        }

        public string GetText(PaymentOrders.StatusReportProcessingResult processingResult, int languageNumber)
        {
            LanguageNumber = languageNumber;
            var sb = new StringBuilder();
            // The order id is empty when StatusReportProcessor could not find the order, and in
            // that case this message is null.
            sb.Append(Translate(GetLocalizableMessage(processingResult.PaymentOrderId)));
            sb.AppendLine();

            // Text holds something different for each status: the original message id when no
            // order was found, the exception message after a processing failure, and the status
            // reason on success.
            foreach(var message in GetLocalizableMessages(processingResult.ProcessingStatus, processingResult.ReportStatus, processingResult.Text))
            {
                sb.Append(Translate(message));
                sb.AppendLine();
            }

            foreach(var commandResult in processingResult.CommandResults)
            {
                var message = GetLocalizableMessage(commandResult);
                if(message != null)
                {
                    sb.Append(Translate(message));
                    sb.AppendLine();
                }
            }

            foreach(var message in processingResult.Messages)
            {
                sb.Append(Translate(message));
                sb.AppendLine();
            }

            return sb.ToString();
        }

        /// <summary>
        /// Builds the status lines. For FailedToFindOrder and ProcessingException the message is
        /// always included. On Success the lines depend on the report type, and the message is
        /// added as a second line only for RJCT and AWIE, and only when it is not empty. Any other
        /// combination yields an empty list.
        /// </summary>
        private IEnumerable<LocalizableMessage> GetLocalizableMessages(PaymentOrders.StatusReportProcessingStatus processingStatus, Messages.PaymentStatusReportType reportStatus, string message)
        {
            var result = new List<LocalizableMessage>();
            switch(processingStatus)
            {
                case PaymentOrders.StatusReportProcessingStatus.FailedToFindOrder:
                    {
                        // The name passed to SetString must match the token in the default text:
                        // "0" here, and "message" in the next case.
                        var m = new LocalizableMessage("PaymentOrderStatusFailedToFoundOrder", "No corresponding payment order was found for: {0}");
                        m.SetString("0", message);
                        result.Add(m);
                        break;
                    }

                case PaymentOrders.StatusReportProcessingStatus.ProcessingException:
                    {
                        var m = new LocalizableMessage("PaymentOrderStatusProcessingException", "Failed to process payment order status report: {message}");
                        m.SetString("message", message);
                        result.Add(m);
                        break;
                    }

                case PaymentOrders.StatusReportProcessingStatus.Success:
                    switch(reportStatus)
                    {
                        case Messages.PaymentStatusReportType.RJCT:
                            result.Add(new LocalizableMessage("PaymentOrderStatusRejected", "Payment order was rejected due to errors"));
                            if(!string.IsNullOrEmpty(message))
                            {
                                var m = new LocalizableMessage("PaymentOrderStatusTopLevelError", "General payment order error: {0}");
                                m.SetString("0", message);
                                result.Add(m);
                            }
                            break;

                        case Messages.PaymentStatusReportType.PART:
                            result.Add(new LocalizableMessage("PaymentOrderStatusPartial", "Payment order was partially accepted"));
                            break;

                        case Messages.PaymentStatusReportType.ACCP:
                            result.Add(new LocalizableMessage("PaymentOrderStatusAccepted", "Payment order {0} has been accepted"));
                            break;

                        case Messages.PaymentStatusReportType.AWIE:
                            result.Add(new LocalizableMessage("PaymentOrderStatusWarning", "Payment order has been accepted with warnings"));
                            if(!string.IsNullOrEmpty(message))
                            {
                                var m = new LocalizableMessage("PaymentOrderStatusTopLevelWarning", "General payment order warning: {0}");
                                m.SetString("0", message);
                                result.Add(m);
                            }
                            break;
                    }
                    break;
            }
            return result;
        }

        /// <summary>
        /// Builds the first line: the item's type in medium form, filled from the id's Boid through
        /// SetId, followed by the order's text wrapped in a link to the order.
        /// </summary>
        private LocalizableMessage GetLocalizableMessage(ItemUniqueId paymentOrderId)
        {
            if(paymentOrderId.IsEmpty)
            {
                return null;
            }

            var link = new BusinessItemLink(paymentOrderId, null);
            var text = businessItemTextService.GetText(paymentOrderId.Id, OblaTec.BW2Browser.ItemCacheFormat.Medium);

            var m = new LocalizableMessage(null, @"[{type:medium}] <href=" + link.Url + ">" + text + @"</href>");
            m.SetId("type", paymentOrderId.Boid);

            return m;
        }

        private LocalizableMessage GetLocalizableMessage(Processing.CommandHandlers.CommandResult commandResult)
        {
            // Failures are reported in red with the command's type name and message before the
            // dictionary is checked, so a listed command, even one mapped to null, still shows its
            // failure.
            if(commandResult.Status == Processing.CommandHandlers.CommandStatus.Fail)
            {
                var m = new LocalizableMessage(null, "<color=red>Failed [{command}]: [{message}]</color>");
                m.SetString("command", commandResult.Command.GetType().Name);
                m.SetString("message", commandResult.Message);
                return m;
            }

            string translationKey;
            if(CommandTransnlationKeys.TryGetValue(commandResult.Command.GetType(), out translationKey))
            {
                if(string.IsNullOrEmpty(translationKey))
                {
                    return null;
                }

                return new LocalizableMessage(translationKey, translationKey);
            }

            // Command types not in the dictionary are reported by their class name.
            var message = new LocalizableMessage(null, "Executed [{command}]");
            message.SetString("command", commandResult.Command.GetType().Name);
            return message;
        }

        private string Translate(LocalizableMessage message)
        {
            return LocalizableMessageTranslator.Translate(message, LanguageNumber);
        }
    }
}
