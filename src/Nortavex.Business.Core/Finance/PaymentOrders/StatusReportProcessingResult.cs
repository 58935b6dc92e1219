/*
 * Carries the outcome of processing one payment status report for a payment order: the fixed order
 * id and statuses, a settable text, and command-result and message lists that callers fill after
 * construction.
 */
using System.Collections.Generic;
using System.Linq;

using Nortavex.Business.Finance.Messages;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.PaymentOrders
{
    public class StatusReportProcessingResult
    {
        public ItemUniqueId PaymentOrderId { get; }
        public StatusReportProcessingStatus ProcessingStatus { get; }
        public PaymentStatusReportType ReportStatus { get; }
        public string Text { get; set; }
        public List<CommandResult> CommandResults { get; }
        public List<LocalizableMessage> Messages { get; }

        /// <summary>
        /// Error when any command failed, when the message list holds anything at all, or when
        /// processing did not end in Success; empty lists with Success give false.
        /// </summary>
        public bool HasError => this.CommandResults.Any(result => result.Status == CommandStatus.Fail) 
            || this.Messages.Any() 
            || this.ProcessingStatus != StatusReportProcessingStatus.Success;

        public StatusReportProcessingResult(ItemUniqueId paymentOrderId, StatusReportProcessingStatus processingStatus, PaymentStatusReportType reportStatus)
        {
            this.PaymentOrderId = paymentOrderId;
            this.ProcessingStatus = processingStatus;
            this.ReportStatus = reportStatus;
            this.CommandResults = new List<CommandResult>();
            this.Messages = new List<LocalizableMessage>();
        }
    }
}
