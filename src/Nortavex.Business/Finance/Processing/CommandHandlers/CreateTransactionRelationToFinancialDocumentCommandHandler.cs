/*
 * Records a link between a financial statement item and a financial document by creating a new
 * relation item that holds both ids.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Finance.Objects;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class CreateTransactionRelationToFinancialDocumentCommandHandler : CommandHandlerBase<Nortavex.Business.Finance.Processing.Commands.CreateTransactionRelationToFinancialDocumentCommand>
	{
		public CreateTransactionRelationToFinancialDocumentCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(CreateTransactionRelationToFinancialDocumentCommand command, ProcessingContext context)
		{
			var item = Portal.CreateItem(FinancialStatementItemRelation.Guid, false);
			item.Properties["FinancialStatementItemRelation_FinancialStatementItem_ID"].ManagedValue = command.FinancialStatementItemId;
			// The document's unique id is converted with ToPropertyValue before it is assigned,
			// while the statement item id is assigned as the command gives it.
			item.Properties["FinancialStatementItemRelation_FinancialDocument_ID"].ManagedValue = command.DocumentId.UniqueId.ToPropertyValue();
			// The item is saved into the shared DbScript rather than straight away, so the
			// relation is written as part of that script.
			item.SaveAndCloseToDBScript(context.DbScript, false);
		}
	}
}
