/*
 * Records a link between a financial statement item and a sales document by creating a
 * FinancialStatementItemRelation item and adding its save to context.DbScript. It mirrors the
 * purchase-side handler, but fills the SalesDocument property instead. A document identity with
 * neither a numeric id nor a GUID makes ToPropertyValue throw ArgumentException before the save.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateTransactionRelationToSalesDocumentCommandHandler : CommandHandlerBase<CreateTransactionRelationToDebtorDocumentCommand>
    {
        public CreateTransactionRelationToSalesDocumentCommandHandler(Portal portal) : base(portal){}

        public override void Handle(CreateTransactionRelationToDebtorDocumentCommand command, ProcessingContext context)
        {
            var biRelation = Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.FinancialStatementItemRelation.Guid);
     
            biRelation.Properties["FinancialStatementItemRelation_FinancialStatementItem_ID"].ManagedValue = command.FinancialStatementItemId;
            // Because Id is checked first, an identity that has both an Id and a GUID is stored by
            // its numeric Id.
            biRelation.Properties["FinancialStatementItemRelation_SalesDocument_ID"].ManagedValue = command.DocumentId.UniqueId.ToPropertyValue();
            
            biRelation.SaveAndCloseToDBScript(context.DbScript);
        }
    }
}
