/*
 * Applies a payment status report to the payment order it refers to. ProcessMessage finds the
 * order by the report's original message id, picks a builder according to the report status, and
 * runs the builder's commands through an executor. The outcome, including command results and
 * builder messages, comes back as a StatusReportProcessingResult, which
 * StatusReportProcessingReport.GetText renders as text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.Business.Finance.Processing.Structures;
using OblaTec.BW2Browser;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.StatusReport
{
    public class StatusReportProcessor : PaymentOrders.IStatusReportProcessor
    {
        private static readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Business.Financials.Processing");

        private Nortavex.Business.Finance.Processing.IDataLoader DataLoader { get; }
        private OblaTec.BW2Browser.Portal Portal { get; }

        public StatusReportProcessor(OblaTec.BW2Browser.Portal portal)
        {
            Portal = portal;
            DataLoader = new PrimeDataLoader(portal);
        }

        public PaymentOrders.StatusReportProcessingResult ProcessMessage(Messages.PaymentStatusReportData data)
        {
            PaymentOrder po = DataLoader.GetPaymentOrder(data.OriginalMessageId);
            if(po == null)
            {
                // When no order is found, the result carries an empty id and puts the original
                // message id in Text, which the report shows in its not-found line.
                return new PaymentOrders.StatusReportProcessingResult(ObjectModel.ItemUniqueId.Empty, PaymentOrders.StatusReportProcessingStatus.FailedToFindOrder, data.Status)
                {
                    Text = data.OriginalMessageId
                };
            }

            var processingResult = new PaymentOrders.StatusReportProcessingResult(po.Id, PaymentOrders.StatusReportProcessingStatus.Success, data.Status)
            {
                Text = data.StatusReason
            };
            try
            {
                // A rejected report rejects the whole order with the status reason. Any other
                // status is handled row by row, and the row builder's messages are copied only
                // after its commands have run.
                if(data.Status == Business.Finance.Messages.PaymentStatusReportType.RJCT)
                {
                    processingResult.CommandResults.AddRange(BuildAndExecute(new PaymentOrderRejectBuilder(DataLoader, po, data.StatusReason)));
                }
                else
                {
                    var builder = new RejectPaymentOrderItemsByReportBuilder(DataLoader, po, data.Rows);
                    processingResult.CommandResults.AddRange(BuildAndExecute(builder));
                    processingResult.Messages.AddRange(builder.Messages);
                }
            }
            catch(Exception ex)
            {
                ts.Error(ex, "Failed to process status report " + data.OriginalMessageId);

                // On an exception a new result replaces the one being built, so command results
                // collected before the failure are not returned.
                return new PaymentOrders.StatusReportProcessingResult(po.Id, PaymentOrders.StatusReportProcessingStatus.ProcessingException, data.Status)
                {
                    Text = ex.Message
                };
            }

            return processingResult;
        }

        private IEnumerable<Processing.CommandHandlers.CommandResult> BuildAndExecute(IProcessingBuilder builder)
        {
            var commands = builder.Build();

            // Unlike AutomaticProcessor, an empty command list is not an error here; it simply
            // yields no results.
            if(!commands.Any())
            {
                return Enumerable.Empty<Processing.CommandHandlers.CommandResult>();
            }

            var executor = new Processing.CommandHandlers.Executor(Portal, true);
            return executor.ExecuteCommands(commands);
        }
    }
}
