/*
 * Runs automatic matching for one financial statement item. A builder factory picks a builder for
 * the item, the builder turns the item into commands, and an executor applies those commands
 * through the portal. Process returns a result pre-filled from the item on every path: command
 * results are added on success, and the exception message is put in Text on failure. A
 * FinancialStatementProcessingException counts as a warning, and its message is also appended to
 * the error message stored on the item; any other exception is only logged as an error.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.BuilderFactories;
using Nortavex.Business.Finance.Processing.Structures;
using Diag=System.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using FinancialStatementItem = Nortavex.Business.Finance.Processing.Structures.FinancialStatementItem;

namespace Nortavex.Business.Finance.Processing
{
    public class AutomaticProcessor
    {
        private static readonly Diag::TraceSource ts = new Diag::TraceSource("Business.Financials.Processing");
        private Nortavex.Business.Finance.Processing.BuilderFactories.BuilderFactoryAutomaticMatching BuilderFactory;

        private OblaTec.BW2Browser.Portal Portal { get; }
        private Nortavex.Business.Finance.Processing.IDataLoader Loader{ get; }


        public AutomaticProcessor(OblaTec.BW2Browser.Portal portal)
        {
            Portal = portal;
            // The factory gets its own PrimeDataLoader over the same portal, so builders read
            // through that loader while the executor works against Portal.
            BuilderFactory = new BuilderFactoryAutomaticMatching(new PrimeDataLoader(portal));
        }

        public FinancialStatementItemProcessingResult Process(Finance.Processing.Structures.FinancialStatementItem item)
        {
            var res = new FinancialStatementItemProcessingResult()
            {
                StatementItemUniqueId = item.UniqueId,
                Amount = item.Amount,
                TransactionCurrencyId = item.TransactionCurrencyId,
                CounterpartyName = item.GetCounterPartyName(),
            };

            try
            {
                var builder = BuilderFactory.Create(item);

                // A null builder means the factory found nothing to do for this item, so the
                // result goes back with no command results and no Text.
                if(builder == null)
                {
                    return res;
                }

                var commands = builder.Build();

                // An empty command list is treated as an error. The general catch below handles
                // it, so it is logged as an error and its message ends up in Text.
                if(!commands.Any())
                {
                    throw new InvalidOperationException($"Builder [{builder}] created an empty set of commands");
                }

                var commandExecutor = new CommandHandlers.Executor(Portal, true);
                res.CommandResults.AddRange(commandExecutor.ExecuteCommands(commands));
            }
            catch(FinancialStatementProcessingException ex)
            {
                ts.Warning("Failed to process financial statement item: " + ex.Message);
                SetFinancialStatementItemWarning(item, ex);
                res.Text = ex.Message;
            }
            catch(Exception ex)
            {
                ts.Error(ex, $"Failed to process financial statement item {item.Id}");
                res.Text = ex.Message;
            }

            return res;
        }

        private void SetFinancialStatementItemWarning(FinancialStatementItem item, FinancialStatementProcessingException exception)
        {
            // Nothing is written for an empty message, so the item's stored message is left
            // unchanged.
            if(string.IsNullOrEmpty(exception.Message))
            {
                return;
            }

            // Opened for edit inside the try, so a failure to open is logged like a failed save
            // and does not escape the catch in Process.
            BusinessItem bo = null;
            try
            {
                bo = Portal.OpenItem(item.FinancialStatementItemId, BusinessItem.OpenStyle.OpenForWrite, null);
                string message = bo.Properties["FinancialStatementItem_ErrorMessage"].ValueAsString;
                string newMessage = exception.Message;
                // Messages build up across runs: a stored "A" and a new "B" become "A; B", and
                // then the whole string is cut by TruncateTo(300, true).
                if(!string.IsNullOrEmpty(message))
                {
                    newMessage = message + "; " + newMessage;
                }

                bo.Properties["FinancialStatementItem_ErrorMessage"].ManagedValue = newMessage.TruncateTo(300, true);
                bo.SaveAndClose();
            }
            catch(Exception ex)
            {
                // Errors here are logged and not rethrown, so Process still returns its result
                // after a failed write.
                ts.Error(ex, "Failed to add error message to financial statement item");
            }
            finally
            {
                // Runs after a failed open or a failed save as well, so the item is not left open
                // for write.
                BusinessItem.CloseItemIfOpen(bo);
            }
        }
    }
}
