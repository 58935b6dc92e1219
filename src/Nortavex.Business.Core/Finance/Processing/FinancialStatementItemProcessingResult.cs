/*
 * Collects, for one financial statement item, its text, unique id, amount, currency and
 * counterparty, together with every command result produced while processing it.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementItemProcessingResult
    {
        public string Text { get; set; }
        public ItemUniqueId StatementItemUniqueId { get; set; }
        
        public decimal Amount { get; set; }
        public long TransactionCurrencyId { get; set; }
        public string CounterpartyName { get; set; }

        public List<CommandHandlers.CommandResult> CommandResults { get; }

        public FinancialStatementItemProcessingResult()
        {
            CommandResults = new List<CommandHandlers.CommandResult>();
        }

        /// <summary>
        /// True as soon as any recorded result has Fail status; an empty list counts as no error.
        /// </summary>
        public bool HasError => CommandResults.Any(result => result.Status == CommandHandlers.CommandStatus.Fail);
    }
}
