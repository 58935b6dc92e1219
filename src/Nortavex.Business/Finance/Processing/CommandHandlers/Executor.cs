/*
 * Maps each command type to a handler built once with the executor's portal, then runs collections
 * of commands through those handlers. For each collection it opens a transactional script and one
 * processing context that every handler in that collection shares, and handlers queue their writes
 * on it in collection order. When every command succeeds, the script is executed and the new
 * database ids are copied back onto created documents. Results are appended in the order the
 * commands ran.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    /// <summary>
    /// Runs command collections, each in its own transaction, and returns one result per attempted
    /// command.
    /// </summary>
    public class Executor
    {
        private static readonly TraceSource Trace = new TraceSource("Business.Financials.Processing");
        /// <summary>
        /// Filled once per executor; handlers use the portal of the executor that created them.
        /// </summary>
        private Dictionary<Type, ICommandHandler> Handlers;

        private void CreateHandlers(Portal portal)
        {
            // A second call keeps the existing handlers, so they stay bound to the first portal
            // even if a different one is passed.
            if (Handlers != null)
            {
                return;
            }

            // Some handler classes serve more than one command type: the Failed and Successful
            // payment-order item commands each get their own instance of the same handler class.
            // The debtor relation command maps to the sales-document handler. A duplicate key in
            // this initializer would throw in the constructor.
            Handlers = new Dictionary<Type, ICommandHandler>
            {
                {typeof(SetCreditorPaymentDraftStatusPaidCommand), new SetCreditorPaymentDraftStatusPaidCommandHandler(portal)},
                {typeof(SetCreditorPaymentDraftStatusNotPaidCommand), new SetCreditorPaymentDraftStatusNotPaidCommandHandler(portal)},
                {typeof(CreateCreditorPaymentCommand), new CreateCreditorPaymentCommandHandler(portal)},
                {typeof(CreateDebtorPaymentCommand), new CreateDebtorPaymentCommandHandler(portal)},
                {typeof(CreateDebtorRefundCommand), new CreateDebtorRefundCommandHandler(portal)},
                {typeof(CreateTransactionRelationToCreditorDocumentCommand), new CreateTransactionRelationToPurchaseDocumentCommandHandler(portal)},
                {typeof(CreateTransactionRelationToDebtorDocumentCommand), new CreateTransactionRelationToSalesDocumentCommandHandler(portal)},
                {typeof(CreateTransactionRelationToFinancialDocumentCommand), new CreateTransactionRelationToFinancialDocumentCommandHandler(portal)},
                {typeof(SetFinancialStatementItemLinkedCommand), new SetFinancialStatementItemLinkedCommandHandler(portal)},

                {typeof(SetCreditorPaymentOrderStatusClosedCommand), new SetCreditorPaymentOrderStatusClosedCommandHandler(portal)},
                {typeof(SetDebtorPaymentOrderStatusClosedCommand), new SetDebtorPaymentOrderStatusClosedCommandHandler(portal)},
                {typeof(SetCreditorInvoiceStatusNotPaidCommand), new SetCreditorInvoiceStatusNotPaidCommandHandler(portal)},
                {typeof(SetCreditorInvoiceStatusPaidCommand), new SetInvoiceDocumentStatusPaidCommandHandler(portal)},
                {typeof(SetCreditorPaymentOrderItemFailedCommand), new SetCreditorPaymentOrderItemCommandHandler(portal)},
                {typeof(SetCreditorPaymentOrderItemSuccessfulCommand), new SetCreditorPaymentOrderItemCommandHandler(portal)},
                {typeof(SetDebtorRefundStatusNotPaidCommand), new SetDebtorRefundStatusNotPaidCommandHandler(portal)},
                {typeof(SetDebtorPaymentOrderItemFailedCommand), new SetDebtorPaymentOrderItemCommandHandler(portal)},
                {typeof(SetDebtorPaymentOrderItemSuccessfulCommand), new SetDebtorPaymentOrderItemCommandHandler(portal)},
                {typeof(SetDebtorRefundStatusPaidCommand), new SetSalesRefundStatusPaidCommandHandler(portal)},

                {typeof(ClearDebtorDocumentsCommand), new ClearDebtorDocumentsCommandHandler(portal)},
                {typeof(ClearCreditorDocumentsCommand), new ClearBalancedCreditorDocumentsCommandHandler(portal)},
                {typeof(ClearCreditorDocumentsWithCostReductionCommand), new ClearCreditorDocumentsWithCostReductionCommandHandler(portal)},
                {typeof(CreateSingleFinancialDocumentCommand), new CreateSingleFinancialDocumentCommandHandler(portal)},
                {typeof(CreateCreditorRefundCommand), new CreateCreditorRefundCommandHandler(portal)},
                {typeof(LinkFinancialStatementBatchItemCommand), new LinkFinancialStatementBatchItemCommandHandler(portal)},
                {typeof(UpdateFinancialStatementStatusCommand), new UpdateFinancialStatementStatusCommandHandler(portal)},
                {typeof(UpdateFinancialStatementBatchItemStatusCommand), new UpdateFinancialStatementBatchItemStatusCommandHandler(portal)},
                {typeof(SetCreditorDocumentExchangeRateCommand), new SetCreditorDocumentExchangeRateCommandHandler(portal)},
                {typeof(SetDebtorDocumentExchangeRateCommand), new SetDebtorDocumentExchangeRateCommandHandler(portal)},
                {typeof(SetDebtorDocumentStatusCommand), new SetDebtorDocumentStatusCommandHandler(portal)},
                {typeof(SetCreditorDocumentStatusCommand), new SetCreditorDocumentStatusCommandHandler(portal)}
            };
        }

        private Portal Portal { get; }
        /// <summary>
        /// Copied into every ProcessingContext; it is true when the caller omits the argument.
        /// </summary>
        private bool IsProcessingAccountStatement { get; }

        public Executor(Portal portal, bool isProcessingAccountStatement = true)
        {
            Portal = portal;
            IsProcessingAccountStatement = isProcessingAccountStatement;
            // Built before any command runs, so GetHandler can index the dictionary without a null
            // check.
            CreateHandlers(portal);
        }
    
        /// <summary>
        /// Each collection's script is executed before the next collection starts, so a later
        /// failure does not undo an earlier collection that already ran.
        /// </summary>
        public IEnumerable<CommandResult> ExecuteCommands(IEnumerable<CommandCollection> commandCollections)
        {
            var results = new List<CommandResult>();
            foreach (var commandCollection in commandCollections)
            {
                // The inner overload returns a List, so the failure check below walks a finished
                // list and does not run any command a second time.
                var executed = ExecuteCommands(commandCollection);
                results.AddRange(executed);
                // Stops at the first collection with a failure; collections after it are never
                // attempted and get no result.
                if (executed.Where(r => r.Status == CommandStatus.Fail).Any())
                {
                    break;
                }
            }
            return results;
        }

        /// <summary>
        /// Handlers only queue writes on the script, so a failure before Execute leaves nothing
        /// written for this collection.
        /// </summary>
        public IEnumerable<CommandResult> ExecuteCommands(CommandCollection commands)
        {
            var result = new List<CommandResult>();
            // The using block disposes the script on the early return as well as on normal exit.
            using (var dbs = Portal.CreateTransactionalDBScript())
            {
                // There is one context per collection, so every handler in it writes to the same
                // script and sees the same statement flag.
                var context = new ProcessingContext(dbs, IsProcessingAccountStatement);
                foreach(var command in commands)
                {
                    try 
                    {
                        // Order matters: a later handler may refer by guid to a document that an
                        // earlier command only queued, as the sales-document relation handler
                        // allows.
                        GetHandler(command).Handle(command, context);
                        // Success here only means the writes were queued. If Execute below throws,
                        // the exception leaves this method instead of turning into Fail results.
                        result.Add(CommandResult.Success(command));
                    }
                    catch(Exception ex)
                    {
                        Trace.Error1(ex, $"Failed to process command  {command}");
                        result.Add(CommandResult.Fail(command, ex.Message));
                        // Returning inside the using disposes the script without running it, and
                        // the commands after the failed one get no result.
                        return result;
                    }
                }

                // Runs all queued writes at once; only after this do created items have database
                // ids.
                var resultSet = dbs.Execute();
                // Guids resolve only against the result set of this Execute, so this call must
                // come after it and stay inside the using block.
                AssignResolvedId(commands, dbs, resultSet);
            }
            return result;
        }

        /// <summary>
        /// Replaces each created document's guid-only id with its database id, keeping the guid, so
        /// callers see the stored ids.
        /// </summary>
        private static void AssignResolvedId(CommandCollection commands, DBScript dbs, OblaTec.BW2Browser.Database.ResultSet rs)
        {
            foreach (var commandBase in commands)
            {
                // Only creation commands carry a document whose id needs resolving; every other
                // command is skipped.
                if (commandBase is CreateDocumentCommand command)
                {
                    // Looks up the database id that the script assigned to the row queued under
                    // this document's guid.
                    long resolvedId = dbs.GetResolvedID(rs, command.Document.UniqueId.Guid);
                    // Only the numeric id changes; Boid and Guid are kept. For example, an id
                    // holding just guid G becomes (4711, its Boid, G) if the script stored the row
                    // as 4711, so later lookups by either id or guid find the same document.
                    command.Document.SetUniqueId(new ItemUniqueId(resolvedId, command.Document.UniqueId.Boid, command.Document.UniqueId.Guid));
                }
            }
        }

        private ICommandHandler GetHandler(ICommand command)
        {
            // A command type with no registered handler throws KeyNotFoundException, which is
            // caught and reported as a failed command.
            return Handlers[command.GetType()];
        }
    }
}
