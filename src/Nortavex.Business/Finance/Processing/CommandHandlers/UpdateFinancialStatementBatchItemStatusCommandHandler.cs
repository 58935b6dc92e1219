/*
 * Sets the status of a financial statement batch item after checking that the item belongs to the
 * statement named in the command. The status comes from a query of that statement's own status.
 * The change is queued into the shared DbScript rather than saved at once.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing.Commands;
using static Nortavex.Business.Constants.Finance.Objects;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class UpdateFinancialStatementBatchItemStatusCommandHandler : CommandHandlerBase<UpdateFinancialStatementBatchItemStatusCommand>
	{
		public UpdateFinancialStatementBatchItemStatusCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(UpdateFinancialStatementBatchItemStatusCommand command, ProcessingContext context)
		{
			var batchItem = Portal.OpenItem(command.FinancialStatementBatchItemId, FinancialStatementBatchItem.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// Rejects a command that pairs a batch item with a different statement. For
				// example, an item linked to statement 10 under a command naming 11 throws before
				// anything is written.
				if (batchItem.Properties["FinancialStatementItem_Related_FinancialStatement_ID"].ValueAsInt64 != command.RelatedFinancialStatementId)
				{
					throw new ArgumentException("Command related financial statement id does not match the value in batch item");
				}

				var status = GetBatchItemStatus(command.RelatedFinancialStatementId);
				batchItem.Properties["FinancialStatementItem_Status"].ManagedValue = (int)status;
				batchItem.SaveAndCloseToDBScript(context.DbScript, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(batchItem);
			}
		}
		private FinancialStatementItemStatus GetBatchItemStatus(long financialStatementId)
		{
			var statementSql = $@"SELECT FinancialStatement_Status
FROM terpFinancialStatements
WHERE FinancialStatement_ID = {financialStatementId}";
			// Single throws if the statement id matches no row or more than one, so a missing
			// statement surfaces as an exception here.
			var statementRows = Portal.GetTable(statementSql)
				.GetTableRows()
				.Select(r => (FinancialStatementStatus)Convert.ToInt32(r["FinancialStatement_Status"]))
				.Single();
			if (statementRows == FinancialStatementStatus.Closed)
				return FinancialStatementItemStatus.Linked;
			return FinancialStatementItemStatus.Linked;
		}
	}
}
