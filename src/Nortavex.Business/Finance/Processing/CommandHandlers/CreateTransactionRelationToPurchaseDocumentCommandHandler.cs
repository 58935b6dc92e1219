/*
 * Records a link between a financial statement item and a purchase document by creating a
 * FinancialStatementItemRelation item and adding its save to the shared context.DbScript. The
 * document reference goes through ToPropertyValue, which accepts either a numeric id or a GUID. It
 * throws ArgumentException when the reference has neither, and this happens before anything is
 * saved.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateTransactionRelationToPurchaseDocumentCommandHandler : CommandHandlerBase<CreateTransactionRelationToCreditorDocumentCommand>
    {
        public CreateTransactionRelationToPurchaseDocumentCommandHandler(Portal portal) : base(portal){}

        public override void Handle(CreateTransactionRelationToCreditorDocumentCommand command, ProcessingContext context)
        {
            var biRelation = Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.FinancialStatementItemRelation.Guid);
     
            biRelation.Properties["FinancialStatementItemRelation_FinancialStatementItem_ID"].ManagedValue = command.FinancialStatementItemId;
            // This stores either the numeric id or a ResolveID wrapper around the GUID, depending
            // on which one the document identity carries.
            biRelation.Properties["FinancialStatementItemRelation_PurchaseDocument_ID"].ManagedValue = command.DocumentId.UniqueId.ToPropertyValue();
            
            biRelation.SaveAndCloseToDBScript(context.DbScript);
        }
    }
}
