/*
 * Recomputes a financial statement's status from the statuses of its items and saves it. Handle
 * opens the statement for writing and asks GetFinancialStatementStatus for the new value, which
 * queries the items table directly. It then stores the result as an integer through
 * context.DbScript.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class UpdateFinancialStatementStatusCommandHandler : CommandHandlerBase<UpdateFinancialStatementStatusCommand>
    {
        public UpdateFinancialStatementStatusCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        { }

        public override void Handle(UpdateFinancialStatementStatusCommand command, ProcessingContext context)
        {
            BusinessItem initialItem = this.Portal.OpenItem(command.FinancialStatementId, BusinessItem.OpenStyle.OpenForWrite, null);
            try
            {
                var newStatus = GetFinancialStatementStatus(command.FinancialStatementId);

                initialItem.Properties["FinancialStatement_Status"].ManagedValue = (int)newStatus;
                initialItem.SaveAndCloseToDBScript(context.DbScript, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(initialItem);
            }
        }

        /// <summary>
        /// Maps item statuses to a statement status. Every item Linked gives Closed, some Linked
        /// gives InProcessing, and none Linked gives Loaded. Example: three items with one Linked
        /// count 1 of 3, so the result is InProcessing.
        /// </summary>
        private FinancialStatementStatus GetFinancialStatementStatus (Int64 financialStatementId)
        {
            var query =
$@"SELECT FinancialStatementItem_Status
FROM terpFinancialStatementsItems
WHERE FinancialStatementItem_FinancialStatement_ID = {financialStatementId}";

            List<FinancialStatementItemStatus> itemStatuses = Portal.GetTable(query).GetTableRows().Select(r =>
            {
                Int32 statusId = Convert.ToInt32(r["FinancialStatementItem_Status"]);
                return (FinancialStatementItemStatus)statusId;

            }).ToList();

            // A statement with no items counts as Closed, the same result the equality check below
            // would give for 0 of 0.
            if (!itemStatuses.Any())
                return FinancialStatementStatus.Closed;

            int allItems = itemStatuses.Count();
            int linkedItemsCount = itemStatuses.Where(itemStatus => itemStatus == FinancialStatementItemStatus.Linked).Count();

            if (linkedItemsCount == allItems)
                return FinancialStatementStatus.Closed;

            if (linkedItemsCount > 0)
                return FinancialStatementStatus.InProcessing;

            return FinancialStatementStatus.Loaded;
        }

    }
}
